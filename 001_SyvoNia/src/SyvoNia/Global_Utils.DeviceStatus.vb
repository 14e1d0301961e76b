' Starts up energy logging, publishes pending device status changes, and provides small conversion
' and formatting helpers for devices, relays, paths, speakers and colours.
' StartUp_StartEnergy_Real prepares the energy database and then fills the synchronized EnergyList
' from the device list. CommitDeviceStatusNow is the single point where each device's pending
' NewDevValue, NewDevString and NEW_InvalidValue become its current state. It also decides whether
' a change or a plain set occurred, and drives logging, the change queue, trigger evaluation,
' scripts and webhooks. Both routines walk DeviceListSync under its SyncRoot lock and use the same
' "K" plus reference key format as the other lookups here.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports System.IO
Imports Scheduler

Imports HomeSeerAPI
Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Communication.Scs.Communication
Imports Scheduler.Classes
Imports HomeSeer.PluginSdk.Events
Imports HomeSeer.PluginSdk
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports MailWorker_SMTP

#End Region


Namespace SyvoNia
Partial Module Global_Utils

#Region "EnergyMonitorRelated"


    ''' <summary>
    ''' Energy Startup
    ''' This code starts up Energy Data.
    ''' </summary>
    Friend Sub StartUp_StartEnergy_Real()
        ' Energy startup stops early, with nothing allocated, when energy is disabled or the size
        ' setting is zero; only the zero-size case writes a log line.
        If gEnableEnergy = False Then
            Exit Sub
        End If
        If gEnergySizeMB = 0 Then
            WriteMon("Info", "The energy database has been disabled by user setting - no energy logging will take place." _
         , "")
            Exit Sub
        End If

        Try
            ' The list is built only once, so a repeated startup keeps what is already loaded;
            ' EnergyList is the thread-safe wrapper and EnergyList_Sync is the inner list it
            ' wraps.
            If EnergyList Is Nothing Then
                EnergyList_Sync = New SortedList
                EnergyList = SortedList.Synchronized(EnergyList_Sync)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception initializing Energy data storage: " & ex.Message)
            Exit Sub
        End Try

        'First part initializes the SQLite Database (if it does not exist)

        'If we have an energy database in the old location/name, rename it and use it to convert to the new database
        Dim EnergyDBFileName As String = FixPath(gExePath & "\Data\Energy\Energy.hsd")
        Dim logDBFileName As String = EnergyDBFileName
        Dim OldEnergyDBFileName = "" 'We no longer get the old energy items - we initialize new.
        Dim Old_Found As Boolean = False

        'Standard database updates
        Try
            ' The database object is also created only once and is reused on later calls.
            If HSDBEnergy Is Nothing Then HSDBEnergy = New AlvoTra.EnergyDatabase

            ' The folder must exist before SetDB and CreateEnergyDB point at a file inside it.
            If Not Directory.Exists(FixPath(gExePath & "\Data\Energy")) Then Directory.CreateDirectory(FixPath(gExePath & "\Data\Energy"))

            Dim AlteredEnergyDB As String = ""
            ' SetDB runs before the existence check so that DB_Is_Malformed inspects this same
            ' file.
            HSDBEnergy.SetDB(EnergyDBFileName)
            ' Because the operator is Or rather than OrElse, DB_Is_Malformed is called even when
            ' the file is missing; either condition makes CreateEnergyDB run.
            If Not FileExists(EnergyDBFileName) Or (HSDBEnergy.DB_Is_Malformed()) Then
                Dim EnergyDBCreated As Boolean = HSDBEnergy.CreateEnergyDB(EnergyDBFileName) 'This gets called if the Energy database did not exist, it creates it.

                If EnergyDBCreated Then
                    WriteMon("Energy", "The Energy database was successfully created.")
                Else
                    WriteMon("Energy", "Error, the Energy database was not created.", "#FF0000", 0, "StartUp_StartEnergy")
                End If
            End If
            Try
                ' AlterEnergyDB reports its work as a string of pipe-delimited markers, and each
                ' marker found below produces its own log line, so several can be logged together.
                AlteredEnergyDB = HSDBEnergy.AlterEnergyDB() 'This gets called to update the Energy database.
                If AlteredEnergyDB.Contains("|Altered|") Then
                    WriteMon("Energy", "The Energy database was successfully updated: Energy table was altered.")
                End If
                If AlteredEnergyDB.Contains("|Control Altered|") Then
                    WriteMon("Energy", "The Energy database was successfully updated: Control table was altered.")
                End If
                If AlteredEnergyDB.Contains("|Added Rates|") Then
                    WriteMon("Energy", "The Energy database was successfully updated: Rate table was added.")
                End If
                If AlteredEnergyDB.Contains("|Added Graphs|") Then
                    WriteMon("Energy", "The Energy database was successfully updated: Graphs table was added.")
                End If
                If AlteredEnergyDB.Contains("|Added GraphData|") Then
                    WriteMon("Energy", "The Energy database was successfully updated: GraphData table was added.")
                End If
                If AlteredEnergyDB.Contains("|Added LinkedGraphs|") Then
                    WriteMon("Energy", "The Energy database was successfully updated: LinkedGraphs table was added.")
                End If
                If AlteredEnergyDB.Contains("|Error|") Then
                    WriteMon("Energy", "An error occurred updating the Energy database: A table was not added/updated.")
                End If

            Catch ex As Exception
                WriteMon("Energy", "Error, the Energy database was not updated:" & ex.Message, "#FF0000", 0, "StartUp_StartEnergy")
            End Try
        Catch ex As Exception
            WriteMon("Error", "Exception initializing Energy database service: " & ex.Message)
            Exit Sub
        End Try

        'First time conversion of old energy database to new one as needed
        If Old_Found AndAlso Not String.IsNullOrEmpty(OldEnergyDBFileName.Trim) Then
            If FileExists(OldEnergyDBFileName) Then
                Try
                    WriteMon("Energy DB Warning", "Data from the old energy database (" & OldEnergyDBFileName & ") is being converted and added to the new energy database (" & EnergyDBFileName & "). Please wait...")

                    Dim olddb As New AlvoTra.EnergyDatabase
                    olddb.SetDB(OldEnergyDBFileName)
                    Dim bSuccess As Boolean = True
                    Dim ELst As List(Of Energy) = olddb.GetAllEnergy
                    If Not ELst Is Nothing Then
                        If ELst.Count > 0 Then
                            Try
                                bSuccess = True
                                For Each en As Energy In ELst
                                    If en Is Nothing Then
                                        Continue For
                                    End If
                                    If Not HSDBEnergy.AddUpdateEnergy(en) Then
                                        bSuccess = False
                                        Exit For
                                    End If
                                Next
                            Catch ex As Exception
                                bSuccess = False
                            End Try
                            If bSuccess Then
                                Try
                                    Dim DetailList As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData) = olddb.GetAllEnergyData()
                                    If Not DetailList Is Nothing Then
                                        If DetailList.Count > 0 Then
                                            Try
                                                If Not HSDBEnergy.AddDataRecords(DetailList) Then bSuccess = False
                                            Catch ex As Exception
                                                bSuccess = False
                                            End Try
                                            If Not bSuccess Then
                                                WriteMon("Energy DB Error", "Failed saving energy detail data from the old database into the new database!")
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    bSuccess = False
                                End Try
                                If Not bSuccess Then
                                    WriteMon("Energy DB Error", "Failed to retrieve old energy data detail from the old database.  It has NOT been moved to the new database.")
                                End If
                            End If
                        End If
                    End If
                    If Not bSuccess Then
                        WriteMon("Energy DB Warning", "Failed to get old energy records from the old database - it may have been empty.")
                    End If

                Catch ex As Exception
                    WriteMon("Energy DB Error", "Exception processing old energy database for conversion to the new one. Old=" & OldEnergyDBFileName & ", Exception=" & ex.Message)
                End Try

            End If
        End If

        'Load Energy details into EnergyList
        Try
            Dim dv As DeviceClass = Nothing
            Dim en As Energy = Nothing
            ' The load phase ends quietly when there is no database object or no devices, which
            ' leaves EnergyList empty but allocated.
            If HSDBEnergy Is Nothing Then Exit Sub
            If DeviceListSync Is Nothing Then Exit Sub
            If DeviceListSync.Count < 1 Then Exit Sub

            ' The lock is held for the whole pass, so other code that locks DeviceListSync waits
            ' until every device's energy record and month of history has been loaded.
            SyncLock (DeviceListSync.SyncRoot)
                For i As Integer = 0 To (DeviceListSync.Count - 1)
                    dv = DeviceListSync.GetByIndex(i)
                    If dv Is Nothing Then Continue For
                    Try
                        ' A lookup failure for one device is treated as having no energy record,
                        ' and the loop goes on to the next device.
                        en = HSDBEnergy.GetEnergy_Ref(dv.HSRef)
                    Catch ex As Exception
                        en = Nothing
                    End Try

                    If Not en Is Nothing Then
                        If Not EnergyList Is Nothing Then
                            ' Keys use "K" plus the device reference, so a device already in
                            ' memory is neither added again nor reloaded.
                            If Not EnergyList.ContainsKey("K" & en.dvRef.ToString) Then
                                If Not en Is Nothing Then
                                    ' A record is kept only when its own reference matches the
                                    ' device being scanned.
                                    If en.dvRef = dv.HSRef Then
                                        Try
                                            EnergyList.Add("K" & en.dvRef.ToString, en)
                                        Catch ex As Exception
                                            WriteMon("Error", "Exception adding energy record for reference " & dv.HSRef.ToString & " to memory: " & ex.Message)
                                            Continue For
                                        End Try
                                        'Load In Energy History - only month back for performance
                                        Try
                                            ' Date strips the time, so the range runs from
                                            ' midnight on the same day last month to midnight
                                            ' today; a failure here is ignored and leaves the
                                            ' record in the list.
                                            en.GetData(Now.AddMonths(-1).Date, Now.Date)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next ' DeviceListSync.Each
            End SyncLock
        Catch ex As Exception
            WriteMon("Error", "Exception loading Energy data for devices: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Device Handling"

    Friend Sub ChangeDeviceStatus_NoTrigger(ByRef dv As DeviceClass)

        ' Copies the pending value and string into the current ones and clears the pending flag
        ' without logging, queuing, trigger evaluation or a timestamp update; InvalidValue is left
        ' untouched.
        If dv Is Nothing Then Exit Sub
        dv.HSdevValue = dv.NewDevValue
        dv.HSdevString = dv.NewDevString
        dv.ChangedValueORString = False

    End Sub

    ''' <summary>
    ''' Here is where we "Commit" device changes.  This evaluates what we did and sees if the status was really a change from the original
    ''' </summary>
    Public Function CommitDeviceStatusNow() As Boolean

        ' CommitBusy stays True for the whole pass and is reset after the outer Try, so an
        ' exception caught by either handler still clears it.
        CommitBusy = True

        Dim dv As DeviceClass = Nothing
        Dim OldValue As Double = 0
        Dim NewValue As Double = 0
        Dim OldString As String = ""
        Dim NewString As String = ""
        Dim OldInvalidValue As Boolean = False
        Dim NewInvalidValue As Boolean = False
        CommitDeviceStatusNow = False
        Try
            ' The result is True when at least one device had its ChangedValueORString flag set,
            ' whether or not its value actually differed.
            If DeviceListSync.Count = 0 Then Exit Try
            SyncLock DeviceListSync.SyncRoot
                For Each de As System.Collections.DictionaryEntry In DeviceListSync
                    dv = de.Value
                    If dv Is Nothing Then Continue For
                    Try
                        ' Flagged devices take the full path with logging, triggers and
                        ' notifications; unflagged ones fall through to the silent reconciliation
                        ' further down.
                        If dv.ChangedValueORString Then
                            NewValue = dv.NewDevValue
                            OldValue = dv.HSdevValue
                            NewString = dv.NewDevString
                            OldString = dv.HSdevString
                            NewInvalidValue = dv.NEW_InvalidValue
                            OldInvalidValue = dv.InvalidValue
                            ' Null strings are normalised to empty before comparing, so null
                            ' versus empty never counts as a string change.
                            If StringIsNullOrEmpty(OldString) Then OldString = ""
                            If StringIsNullOrEmpty(NewString) Then NewString = ""
                            ' Bit &H8 of gDebug turns on per-device tracing of the old and new
                            ' values.
                            If (gDebug And &H8) = &H8 Then fDEBUG_STATUS_CHANGE("Status/Value change: " & DeviceName(dv) & " Invalid=" & dv.NEW_InvalidValue.ToString & ", Old value: " & OldValue.ToString & " New value: " & NewValue.ToString & " Old String: " & OldString & " New String: " & NewString)

                            ' The new state is applied before the trigger and notification calls
                            ' below, so any status they read already reflects the new value.
                            dv.HSdevValue = dv.NewDevValue
                            If StringIsNullOrEmpty(dv.NewDevString) Then dv.NewDevString = ""
                            dv.HSdevString = dv.NewDevString
                            dv.InvalidValue = dv.NEW_InvalidValue

                            'Evaluate Device Triggers for VALUE changes
                            Dim TE As New clsEventTriggerEval_DEVICE
                            ' The trigger record holds the old and new value, string and invalid
                            ' flag captured above, so triggers can compare both sides after the
                            ' device itself has been overwritten.
                            TE.dvRef = dv.HSRef
                            TE.New_Value = NewValue
                            TE.Old_Value = OldValue
                            TE.New_String = NewString
                            TE.Old_String = OldString
                            TE.Old_InvalidValue = OldInvalidValue
                            TE.New_InvalidValue = NewInvalidValue
                            TE.TimeVal = Now
                            ' HSTimeSinceChange is measured from the previous HSLast_Change,
                            ' before this commit updates that timestamp.
                            dv.HSTimeSinceChange = System.DateTime.Now().Subtract(dv.HSLast_Change)
                            ' A change means any difference in value, string or invalid flag; for
                            ' example old 0 and new 100 with equal strings counts, while old 50
                            ' and new 50 with equal strings is a plain set.
                            If (OldValue <> NewValue) Or (OldString <> NewString) Or (OldInvalidValue <> NewInvalidValue) Then
                                If dv.MISC_Check(Nothing, HomeSeerAPI.Enums.dvMISC.NO_LOG) = False Then
                                    If gLogDeviceStatusChanges Then
                                        'Since we (naturally) wait to do all accounting and triggers at commit time, we really have to grab the actual device status here.
                                        If (OldValue <> NewValue) Or (OldInvalidValue <> NewInvalidValue) Then
                                            Dim dCStatus As String = ""
                                            Try
                                                ' If the status text cannot be read, the log line
                                                ' still goes out with an empty status.
                                                dCStatus = CAPICode.CAPIGetStatus(dv.HSRef).Status
                                            Catch ex As Exception

                                            End Try

                                            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "Device Status Change: " & DeviceName(dv.HSRef) & "</a> changed to " & dCStatus & " (" & OldValue.ToString & " to " & NewValue.ToString & ")", dv.HSRef)
                                        End If
                                        If OldString <> NewString Then
                                            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "Device Status Change: " & DeviceName(dv.HSRef) & "</a> changed to " & NewString.ToString, dv.HSRef)
                                        End If
                                    End If
                                End If
                                ' Only real changes update the timestamp and join the change queue
                                ' here; plain sets are handled in the Else branch below.
                                dv.HSLast_Change = Now
                                Global_UtilsHS4.functions.AddDeviceToChangeQueue(dv.HSRef)
                            End If
                            ' Trigger evaluation is queued for every flagged device, including
                            ' plain sets where nothing differs.
                            Call Trigger.TriggerEvalEnqueue(TE, False)

                            ' For a real change the global status-change script runs when one is
                            ' configured, the webhook fires, and value and string handlers run
                            ' only for the part that actually differs.
                            If (OldValue <> NewValue) Or (OldString <> NewString) Or (OldInvalidValue <> NewInvalidValue) Then
                                dv.HSLast_Change = Now
                                If hsapplication.gStatusChangeCBScript IsNot Nothing Then
                                    'Execute GlobalStatusChangeScript
                                    SetValueStringChangeRunScript(dv, NewValue, OldValue)
                                End If
                                Call SendEventWebbHookStatusValueChange(dv.HSRef)
                                ' Value-change notifications, including the alink hook when
                                ' present, fire only when the number differs; a change in string
                                ' or invalid flag alone does not reach them.
                                If OldValue <> NewValue Then
                                    SetValueChange(dv, NewValue, OldValue)
                                    gPISC_Ref.MYHS_ReportDeviceChange(dv, NewValue, OldValue)

                                    If gPISC_Ref.alink IsNot Nothing Then
                                        gPISC_Ref.alink.DeviceChange(dv, NewValue, OldValue)
                                    End If
                                End If
                                If OldString <> NewString Then
                                    SetStringChangeEvent(dv, NewString)
                                End If
                            Else 'NO changes
                                ' A plain set still runs the set handler; unless the device has
                                ' SET_DOES_NOT_CHANGE_LAST_CHANGE, it is also logged when enabled,
                                ' timestamped, queued and sent to the webhook like a change.
                                SetValueSet(dv, NewValue, OldValue)
                                If Not dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE) Then
                                    If dv.MISC_Check(Nothing, HomeSeerAPI.Enums.dvMISC.NO_LOG) = False Then
                                        If gLogDeviceStatusSets Then
                                            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "Device Status Set: " & DeviceName(dv.HSRef) & "</a> set to " & CAPICode.CAPIGetStatus(dv.HSRef).Status & " (" & NewValue.ToString & ")", dv.HSRef)
                                        End If
                                    End If
                                    dv.HSLast_Change = Now
                                    Global_UtilsHS4.functions.AddDeviceToChangeQueue(dv.HSRef)
                                    Call SendEventWebbHookStatusValueChange(dv.HSRef)
                                End If
                            End If
                            ' The flag is cleared after processing, so a device passes through the
                            ' full path once per commit unless something flags it again.
                            CommitDeviceStatusNow = True
                            dv.ChangedValueORString = False
                            Continue For
                        End If


                        ' SCLog makes sure an unflagged device joins the change queue at most once
                        ' per pass, even when its value, string and invalid flag all differ.
                        Dim SCLog As Boolean = False
                        ' Unflagged devices are reconciled silently: current state is brought in
                        ' line with pending state, with no logging, triggers or timestamp update.
                        If dv.NewDevValue = dv.HSdevValue Then
                            'Do Nothing
                        Else
                            dv.HSdevValue = dv.NewDevValue
                            Global_UtilsHS4.functions.AddDeviceToChangeQueue(dv.HSRef)
                            SCLog = True
                        End If
                        ' The pending string is normalised first so that a null pending string
                        ' matches an empty current one.
                        If StringIsNullOrEmpty(dv.NewDevString) Then dv.NewDevString = ""
                        If dv.NewDevString = dv.HSdevString Then
                            'Do Nothing
                        Else
                            dv.HSdevString = dv.NewDevString
                            If SCLog = False Then
                                Global_UtilsHS4.functions.AddDeviceToChangeQueue(dv.HSRef)
                                SCLog = True
                            End If
                        End If
                        ' An invalid-flag difference alone is also enough to queue the device.
                        If dv.NEW_InvalidValue = dv.InvalidValue Then
                            'Do Nothing
                        Else
                            dv.InvalidValue = dv.NEW_InvalidValue
                            If SCLog = False Then
                                Global_UtilsHS4.functions.AddDeviceToChangeQueue(dv.HSRef)
                            End If
                        End If
                    Catch ex As Exception
                        WriteMon("Warning", "In CommitDeviceStatusNow-Inner Loop at line: " & ex.Message)
                    End Try

                Next
            End SyncLock

        Catch ex As Exception When Err.Number = 5
        Catch ex As Exception
            ' Error number 5 is swallowed by the handler just above without a log entry; every
            ' other enumeration error is logged, and devices already committed before it stay
            ' committed.
            WriteMon("Warning", "In CommitDeviceStatusNow, error enumerating devices (" & Err.Number.ToString & ") :" & ex.Message)
        End Try

        ' Set after the Try, so it runs on every exit, including the early exit when the device
        ' list is empty.
        CommitBusy = False

    End Function


    ''' <summary>
    ''' Linear search returning the first non-null device whose HSRef matches, passed back through
    ''' the ByRef dv.
    ''' </summary>
    Public Function colDVMatch(ByVal dvRef As Integer, ByRef colDV As List(Of DeviceClass), ByRef dv As DeviceClass) As Boolean
        colDVMatch = False
        If colDV Is Nothing Then Exit Function
        If colDV.Count < 1 Then Exit Function
        Dim de As DeviceClass = Nothing
        ' dv is reset only after the null and empty checks, so for a null or empty list the
        ' caller's dv keeps its previous value.
        dv = Nothing
        Try
            For Each de In colDV
                If de Is Nothing Then Continue For
                If de.HSRef = dvRef Then
                    dv = de
                    Return True
                End If
            Next
            ' Any exception is swallowed and the function keeps its initial False.
            Return False
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Select Case on a Double: 0 maps to 3 and 100 to 2, and 1 To 99 includes fractions, so 50.5
    ''' maps to 4; 0.5, 99.5, negatives and values above 100 all map to 17.
    ''' </summary>
    Public Function ConvertValueToStatus(ByVal Value As Double) As Integer
        Select Case Value
            Case 0
                ConvertValueToStatus = 3 'Off
            Case 100
                ConvertValueToStatus = 2 'On
            Case 1 To 99
                ConvertValueToStatus = 4 'Dim
            Case Else
                ConvertValueToStatus = 17
        End Select

    End Function
    ''' <summary>
    ''' Only NEWValue decides the result; this overload also treats 99 and 255 as On and narrows the
    ''' Dim range to 1 To 98.
    ''' </summary>
    Public Function ConvertValueToStatus(ByVal OLDValue As Double, ByVal NEWValue As Double) As Integer
        Select Case NEWValue
            Case 0
                ConvertValueToStatus = 3 'Off
            ' 255 is listed alongside 99 and 100, so all three map to 2.
            Case 99, 100, 255
                ConvertValueToStatus = 2 'On
            Case 1 To 98
                ConvertValueToStatus = 4 'Dim
            Case Else
                Return 17
        End Select

    End Function

    ''' <summary>
    ''' Returns the total time since the devices status was last changed in minutes.
    ''' </summary>
    ''' <param name="dv">The dv.</param>
    ''' <param name="TimeToUse">The time to use.</param>
    ''' <returns>System.Int32.</returns>
    Public Function GetDeviceTimeSinceChange(ByRef dv As DeviceClass, ByVal TimeToUse As DateTime) As Integer
        ' With no device, the result is the whole minutes since gProgStartTime; this call is
        ' outside the Try, so an Int32 overflow here reaches the caller.
        If dv Is Nothing Then
            GetDeviceTimeSinceChange = Convert.ToInt32(TimeToUse.Subtract(gProgStartTime).TotalMinutes)
            If GetDeviceTimeSinceChange < 0 Then GetDeviceTimeSinceChange = 0
            Exit Function
        End If
        Try
            ' Comparing a DateTime with Nothing tests for the default value, so a device that has
            ' never changed is measured from program start.
            If dv.HSLast_Change = Nothing Then
                GetDeviceTimeSinceChange = Convert.ToInt32(TimeToUse.Subtract(gProgStartTime).TotalMinutes)
            Else
                ' Convert.ToInt32 rounds to the nearest integer, with halves going to the even
                ' one; for example 30 minutes 45 seconds is 30.75 and gives 31.
                GetDeviceTimeSinceChange = Convert.ToInt32(TimeToUse.Subtract(dv.HSLast_Change).TotalMinutes)
            End If
        Catch ex As Exception
            GetDeviceTimeSinceChange = 0
        End Try
        ' A TimeToUse earlier than the reference time gives a negative span, which is clamped to
        ' 0, as is any conversion error caught above.
        If GetDeviceTimeSinceChange < 0 Then GetDeviceTimeSinceChange = 0

    End Function
    ''' <summary>
    ''' Gets the device time since change.
    ''' </summary>
    ''' <param name="dvRef">The dv ref.</param>
    ''' <param name="TimeToUse">The time to use.</param>
    ''' <returns>System.Int32.</returns>
    Public Function GetDeviceTimeSinceChange(ByVal dvRef As Integer, ByVal TimeToUse As DateTime) As Integer
        Dim dv As DeviceClass = Nothing
        Try
            ' A missing key on a SortedList returns Nothing rather than throwing, so an unknown
            ' reference falls into the program-start branch below.
            dv = DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try

        ' From here on this mirrors the DeviceClass overload, including measuring from program
        ' start and clamping at 0.
        If dv Is Nothing Then
            GetDeviceTimeSinceChange = Convert.ToInt32(TimeToUse.Subtract(gProgStartTime).TotalMinutes)
            If GetDeviceTimeSinceChange < 0 Then GetDeviceTimeSinceChange = 0
            Exit Function
        End If
        Try
            If dv.HSLast_Change = Nothing Then
                GetDeviceTimeSinceChange = Convert.ToInt32(TimeToUse.Subtract(gProgStartTime).TotalMinutes)
            Else
                GetDeviceTimeSinceChange = Convert.ToInt32(TimeToUse.Subtract(dv.HSLast_Change).TotalMinutes)
            End If
        Catch ex As Exception
            GetDeviceTimeSinceChange = 0
        End Try
        If GetDeviceTimeSinceChange < 0 Then GetDeviceTimeSinceChange = 0

    End Function

#End Region

#Region "Register ActiveX and Dll, UnRegister ActiveX Dll (regsvr32)"

    ''' <summary>
    ''' Registers the active X.
    ''' </summary>
    ''' <param name="fname">The fname.</param>
    ''' <param name="unregister">if set to <c>true</c> [unregister].</param>
    ''' <returns>Always <c>false</c>.</returns>
    Public Function RegisterActiveX(ByVal fname As String, Optional ByVal unregister As [Boolean] = False) As Boolean
        Return False
    End Function

#End Region
#Region "Media Speakers"



    ''' <summary>
    ''' Returns an empty string for a null client or when SCString gives nothing, so ":hst" is never
    ''' returned without a base string.
    ''' </summary>
    Friend Function SCStringWithTouch(ByVal sc As clsSpeakerClientInfo) As String
        If sc Is Nothing Then
            Return ""
        End If

        SCStringWithTouch = ""
        Dim s As String = ""
        s = SCString(sc)
        If String.IsNullOrEmpty(s) Then
            Return ""
        End If
        ' The ":hst" suffix is added only when the client's HSTouch flag is True.
        SCStringWithTouch = s & IIf(sc.HSTouch = True, ":hst", "")
    End Function


#End Region

    ''' <summary>
    ''' Formats the name of the relay device command.
    ''' </summary>
    ''' <param name="cmd">The command.</param>
    ''' <returns>System.String.</returns>
    Public Function FormatRelayCommand(ByVal cmd As String) As String
        ' Reads the first three colon-separated fields as unit, point and action and upper-cases
        ' the action, so "3:7:on" becomes "Unit 3 Point 7 ON".
        Return "Unit " & MidString(cmd, 1, ":") & " Point " & MidString(cmd, 2, ":") & " " & UCase(MidString(cmd, 3, ":"))
    End Function
    ''' <summary>
    ''' Removes the relay command.
    ''' </summary>
    ''' <param name="cmd">The command.</param>
    ''' <param name="index">The index.</param>
    ''' <param name="mark">if set to <c>true</c> [mark].</param>
    ''' <param name="remove">if set to <c>true</c> [remove].</param>
    ''' <returns>System.String.</returns>
    Public Function RemoveRelayCommand(ByVal cmd As String, ByVal index As Integer, Optional ByVal mark As Boolean = False, Optional ByVal remove As Boolean = False) As String

        ' Rebuilds a semicolon-separated command list one field at a time; count is the 1-based
        ' field number compared with index.
        Dim origCMD As String = ""
        Dim count As Integer = 1
        Dim tmpcmd As String = ""
        Dim result As String = ""
        ' On Error Resume Next lets any failing statement be skipped, so the result may be partial
        ' rather than raising.
        On Error Resume Next
        Do
            ' The loop ends at the first empty field, so any fields after an empty one, such as
            ' after ";;", are never reached.
            tmpcmd = MidString(cmd, count, ";")
            If tmpcmd = "" Then Exit Do
            ' With remove set, a field that already contains "remove" is dropped whatever its
            ' position.
            If Not (remove And (InStr(1, tmpcmd, "remove") <> 0)) Then
                ' With mark set, the indexed field goes through FindReplace to change "on" and
                ' then "off" into "remove" instead of being dropped.
                If count = index And mark Then
                    tmpcmd = FindReplace(tmpcmd, "on", "remove", 1)
                    tmpcmd = FindReplace(tmpcmd, "off", "remove", 1)
                End If
                ' Without mark, the indexed field is left out; for example "1:2:on;1:3:off" with
                ' index 2 gives "1:2:on", while mark keeps both fields.
                If count <> index Or mark Then
                    If result = "" Then
                        result = tmpcmd
                    Else
                        result = result & ";" & tmpcmd
                    End If
                End If
            End If
            count = count + 1
        Loop Until (1 = 0)
        Return result
    End Function
    ''' <summary>
    ''' Finds the name.
    ''' </summary>
    ''' <param name="st">The st.</param>
    ''' <returns>System.String.</returns>
    Public Function FindName(ByVal st As String) As String
        ' Returns the text after the last backslash, for example "a\b\c.txt" gives "c.txt"; a
        ' string with no backslash comes back unchanged, and empty gives empty.
        FindName = ""
        On Error Resume Next
        If st = "" Then Return ""
        Dim pos As Integer
        Dim i As Integer
        pos = 1
        pos = InStr(pos, st, "\")
        If pos = 0 Then Return st
        pos = 1
        Do
            ' Each pass moves just past the next backslash and records that position in i, so when
            ' InStr returns 0 the value in i is one past the last backslash.
            pos = InStr(pos, st, "\")
            If pos = 0 Then Exit Do
            pos = pos + 1
            i = pos
        Loop Until 1 = 0

        ' If st ends with a backslash, i is past the end and the result is an empty string.
        Return Mid$(st, i)
    End Function


#Region "Color"

    ''' <summary>
    ''' Exchanges the low and high bytes and keeps the middle byte; the variable names do not match
    ''' the byte positions they hold.
    ''' </summary>
    Public Function SwapColor(ByVal color As Integer) As Integer
        Dim blue As Integer = color And &HFF00
        Dim red As Integer = color And &HFF0000
        Dim green As Integer = color And &HFF
        ' Dividing by 65536 moves the high byte down and multiplying moves the low byte up, so
        ' &H123456 becomes &H563412.
        Return CInt((blue) Or (red / 65536) Or (green * 65536))
    End Function

#End Region


End Module
End Namespace
