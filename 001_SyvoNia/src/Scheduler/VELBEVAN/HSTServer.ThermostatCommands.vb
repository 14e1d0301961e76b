' Serves thermostat requests from touch clients: one method reads and broadcasts a thermostat's
' state, and the other applies a client's requested changes. ThermCommand_RefreshThermostatInfo
' treats the plugin-name argument as a device reference. It reads each value through the Get*
' helpers and stores the snapshot in the shared ThermostatDataAr cache under a
' plugin~thermostat~sensor key. It then pushes a THERMOSTATCHANGE message for each matching entry
' in ThermostatSubscriptions. ThermCommand_ThermostatCommand splits a pipe-separated request and
' finds the root device, then sets the heat setpoint, cool setpoint, mode, fan mode and hold mode
' in that order through child devices and CAPI control. It stops at the first failure with an
' error reply and otherwise calls ReplySuccess.
Imports Scheduler
Imports Scheduler.Classes
Imports System.Web.HttpUtility
Imports System.Net.Sockets
Imports System.Web
Imports System.Web.Script.Serialization
Imports Scheduler.VELBEVAN.Module1
Imports Scheduler.VELBEVAN.ClientConnection
Imports Scheduler.Scheduler
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.PluginSdk.Devices

Namespace Scheduler.VELBEVAN
Partial Public Class HSTServer

    ''' <summary>
    ''' Returns Nothing when the device lookup fails or when any of the first seven reads throws,
    ''' and in those cases nothing is cached or broadcast. PlugInName must hold numeric text,
    ''' because it is converted with CInt and used as the device reference.
    ''' </summary>
    Public Function ThermCommand_RefreshThermostatInfo(ByVal PlugInName As String, ByVal ThermostatNumber As Integer, ByVal SensorNumber As Integer) As Module1.ThermostatInfo
        Try
            WriteDebug("Refreshing thermostat info")

            Dim dv As Global.Scheduler.Classes.DeviceClass = Nothing
            Dim tInfo As Module1.ThermostatInfo
            Dim bFound As Boolean

            ' A non-numeric PlugInName makes CInt throw here. The exception is swallowed and dv
            ' stays Nothing, so the next line returns Nothing.
            Try
                dv = GetDeviceByRefLocal(CInt(PlugInName))
            Catch ex As Exception
            End Try

            If dv Is Nothing Then Return Nothing

            tInfo = New Module1.ThermostatInfo
            tInfo.PluginName = PlugInName
            tInfo.ThermostatNumber = ThermostatNumber
            tInfo.SensorNumber = SensorNumber

            ' Every field is preset to a sentinel before its read. For the required reads a throw
            ' returns Nothing, so these sentinels never reach the cache or clients.
            tInfo.CurrentTemp = -999.999
            Try
                tInfo.CurrentTemp = GetTemp(dv)
            Catch ex As Exception
                WriteDebug("Error accessing thermostat plugin GetTemp" & PlugInName)
                Return Nothing
            End Try

            tInfo.HeatSet = -999.999
            Try
                tInfo.HeatSet = GetHeatSet(dv)
            Catch ex As Exception
                WriteDebug("Error accessing thermostat plugin GetHeatSet" & PlugInName)
                Return Nothing
            End Try

            tInfo.CoolSet = -999.999
            Try
                tInfo.CoolSet = GetCoolSet(dv)
            Catch ex As Exception
                WriteDebug("Error accessing thermostat plugin GetCoolSet " & PlugInName)
                Return Nothing
            End Try

            tInfo.ModeSet = -999
            Try
                tInfo.ModeSet = GetModeSet(dv)
            Catch ex As Exception
                WriteDebug("Error accessing thermostat plugin GetModeSet " & PlugInName)
                Return Nothing
            End Try

            tInfo.FanMode = -999
            Try
                tInfo.FanMode = GetFanMode(dv)
            Catch ex As Exception
                WriteDebug("Error accessing thermostat plugin GetFanMode " & PlugInName)
                Return Nothing
            End Try

            tInfo.HoldMode = -999
            Try
                tInfo.HoldMode = GetHoldMode(dv)
            Catch ex As Exception
                WriteDebug("Error accessing thermostat plugin GetHoldMode " & PlugInName)
                Return Nothing
            End Try

            tInfo.CurrentMode = -999
            Try
                tInfo.CurrentMode = GetCurrentMode(dv)
            Catch ex As Exception
                WriteDebug("Error accessing thermostat plugin GetCurrentMode " & PlugInName)
                Return Nothing
            End Try

            ' CurrentFan and IsOperating are optional. A failed read only logs a warning, so -999
            ' or False stays in the snapshot and is cached and sent like a real value.
            tInfo.CurrentFan = -999
            Try
                tInfo.CurrentFan = GetCurrentFan(dv)
            Catch ex As Exception
                WriteDebug("WARNING accessing thermostat plugin CurrentFan, may not be supported " & PlugInName)
            End Try

            tInfo.IsOperating = False
            Try
                tInfo.IsOperating = CBool(GetOperating(dv))
            Catch ex As Exception
                WriteDebug("WARNING accessing thermostat plugin IsOperating, may not be supported " & PlugInName)
            End Try

            ' Example: PlugInName "123", thermostat 1 and sensor 2 give the key "123~1~2". The
            ' cache search below matches entries on this string.
            tInfo.KeyValue = tInfo.PluginName & "~" & tInfo.ThermostatNumber & "~" & tInfo.SensorNumber

            'update the cached entry or add a new one
            bFound = False
            ' Linear search that replaces the first entry with the same key, so refreshes through
            ' this method keep one snapshot per key instead of growing the list.
            For x As Integer = 0 To ThermostatDataAr.Count - 1
                Dim tItem As Module1.ThermostatInfo = CType(ThermostatDataAr(x), Module1.ThermostatInfo)
                If tItem.KeyValue = tInfo.KeyValue Then
                    ThermostatDataAr(x) = tInfo
                    bFound = True
                    Exit For
                End If
            Next
            If Not bFound Then ThermostatDataAr.Add(tInfo)

            ' Logged on every successful refresh, whether or not any value differs from the
            ' previous cached snapshot.
            WriteDebug("THERMOSTAT Change detected")

            'notify the subscribed clients
            For Each de As DictionaryEntry In ThermostatSubscriptions
                ' Subscriptions are matched on the three fields separately rather than on
                ' KeyValue. Each matching entry causes its own SendToClients call with the same
                ' message.
                Dim sItem As Module1.ThermostatSubscriptionItem = CType(de.Value, Module1.ThermostatSubscriptionItem)
                If sItem.PluginName = tInfo.PluginName AndAlso sItem.ThermostatNumber = tInfo.ThermostatNumber AndAlso sItem.SensorNumber = tInfo.SensorNumber Then
                    ' Layout: "THERMOSTATCHANGE|" followed by twelve fields joined by Chr(3) in
                    ' this fixed order, ending with IsOperating as True or False, and the whole
                    ' message closed by Chr(2). Doubles use ToString, so their decimal separator
                    ' follows the current culture.
                    Dim sMsg As String = "THERMOSTATCHANGE|"
                    sMsg = sMsg & tInfo.PluginName & Chr(3)
                    sMsg = sMsg & tInfo.ThermostatNumber & Chr(3)
                    sMsg = sMsg & tInfo.SensorNumber & Chr(3)
                    sMsg = sMsg & tInfo.CurrentTemp.ToString & Chr(3)
                    sMsg = sMsg & tInfo.HeatSet.ToString & Chr(3)
                    sMsg = sMsg & tInfo.CoolSet.ToString & Chr(3)
                    sMsg = sMsg & tInfo.ModeSet.ToString & Chr(3)
                    sMsg = sMsg & tInfo.FanMode.ToString & Chr(3)
                    sMsg = sMsg & tInfo.HoldMode.ToString & Chr(3)
                    sMsg = sMsg & tInfo.CurrentMode.ToString & Chr(3)
                    sMsg = sMsg & tInfo.CurrentFan.ToString & Chr(3)
                    sMsg &= tInfo.IsOperating.ToString
                    ' Goes to all clients through the global server instance, not only to the one
                    ' that made a request.
                    SyvoNia.Global_Vars2.HST_Server.SendToClients(sMsg & Chr(2))
                End If
            Next

            Return tInfo
        Catch ex As Exception
            ' Any other exception is logged under the name GetThermostatInfo and returns Nothing,
            ' the same result a caller gets from a failed read.
            SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "Exception in GetThermostatInfo: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Expects parms as "rootRef|tID|sID|heat|cool|mode|fan|hold". Each of the last five fields
    ''' that is negative or fails to parse is skipped, so a client can change only some settings.
    ''' Example: "45|1|1|72|-1|-1|-1|-1" sets only the heat setpoint on root device 45.
    ''' </summary>
    Protected Sub ThermCommand_ThermostatCommand(ByVal Command_args As Command_Data)
        Try
            ' If the split throws, dataArray is Nothing and the request is answered with NOSTAT
            ' below.
            Command_args.dataArray = Split(Command_args.parms, "|")
        Catch ex As Exception
            Command_args.dataArray = Nothing
        End Try

        Dim tID, sID As Integer
        Dim iResult As Integer = 0
        Dim dvRoot, dvChild As Global.Scheduler.Classes.DeviceClass
        Dim RootRef As Integer
        Dim bSupportsStat As Boolean
        Dim HeatSet, CoolSet As Double
        Dim ModeSet, FanMode, HoldMode As Integer

        Try
            If Command_args.dataArray Is Nothing Then
                ' Every reply starts with the request id and a pipe and ends with Chr(2), matching
                ' the framing of the change messages.
                Command_args.sender.SendData(Command_args.id & "|NOSTAT" & Chr(2))
                Exit Sub
            End If

            ' Requests with fewer than eight fields are rejected before any device is touched,
            ' which keeps indexes 0 through 7 below in range.
            If Command_args.dataArray.Length < 8 Then
                SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(1-Command_Args.parms) ThermostatCommand was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
                Command_args.sender.SendData(Command_args.id & "|(1-Command_Args.parms) ThermostatCommand was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If

            Command_args.sRet = ""
            tID = -1
            sID = -1

            ' CInt throws on non-numeric text. That exception reaches the outer catch and produces
            ' reply (12) rather than the bad-reference replies.
            RootRef = CInt(Command_args.dataArray(0))
            If Not (RootRef > 0) Then
                SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(11-PlugName) ThermostatCommand was provided with a bad reference number for thermostat root device.", "", 0, "HomeSeer", 0, True, 0, 0)
                Command_args.sender.SendData(Command_args.id & "|(11-PlugName) ThermostatCommand was provided with a bad reference number for thermostat root device." & Chr(2))
                Exit Sub
            End If

            dvRoot = GetDeviceByRefLocal(RootRef)
            If dvRoot Is Nothing Then
                SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(2-PlugName) ThermostatCommand was provided with a bad reference number for thermostat root device.", "", 0, "HomeSeer", 0, True, 0, 0)
                Command_args.sender.SendData(Command_args.id & "|(2-PlugName) ThermostatCommand was provided with a bad reference number for thermostat root device." & Chr(2))
                Exit Sub
            End If

            ' Both IDs must parse to at least 1. Child devices are then found from dvRoot alone.
            tID = GetStringNumber(Command_args.dataArray(1))
            sID = GetStringNumber(Command_args.dataArray(2))
            If tID < 1 Or sID < 1 Then
                SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(3-tID/sID) ThermostatCommand was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
                Command_args.sender.SendData(Command_args.id & "|(3-tID/sID) ThermostatCommand was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If

            bSupportsStat = True
            If Not bSupportsStat Then
                SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(5) ThermostatCommand failed SupportsStat at the specified IDs: " & tID.ToString & "/" & sID.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                Command_args.sender.SendData(Command_args.id & "|(5) ThermostatCommand failed SupportsStat at the specified IDs: " & tID.ToString & "/" & sID.ToString & Chr(2))
                Exit Sub
            End If

            'heat setpoint
            Try
                ' A parse failure becomes -1, which the next test treats as "leave this setting
                ' unchanged".
                HeatSet = GetStringDouble(Command_args.dataArray(3))
            Catch ex As Exception
                HeatSet = -1
            End Try
            ' Zero counts as a real setpoint; only negative values skip the step.
            If HeatSet >= 0 Then
                Try
                    ' The child with control subtype 1 receives the heat value. If no such child
                    ' exists, iResult stays 0, so the step counts as successful although nothing
                    ' is sent.
                    dvChild = GetThermChildDevice(dvRoot, CType(17, EFeatureType), CType(1, EThermostatControlFeatureSubType), CType(-1, EThermostatStatusFeatureSubType))
                    If dvChild IsNot Nothing Then
                        Dim CC As New HomeSeerAPI.CAPI.CAPIControl(dvChild.Ref(Nothing))
                        ' The allowed range comes from the child's control pair at value 20, or at
                        ' value 50 if there is none at 20. Example: with a range of 40 to 90, a
                        ' request for 95 is sent as 90. With neither pair present, the value is
                        ' sent unclamped.
                        Dim vsp As HomeSeerAPI.VSVGPairs.VSPair = SyvoNia.Global_Vars2.hsiface.DeviceVSP_Get(dvChild.Ref(Nothing), 20, HomeSeerAPI.ePairStatusControl.Control)
                        If vsp Is Nothing Then vsp = SyvoNia.Global_Vars2.hsiface.DeviceVSP_Get(dvChild.Ref(Nothing), 50, HomeSeerAPI.ePairStatusControl.Control)
                        If vsp IsNot Nothing Then
                            If HeatSet < vsp.RangeStart Then HeatSet = vsp.RangeStart
                            If HeatSet > vsp.RangeEnd Then HeatSet = vsp.RangeEnd
                        End If
                        CC.ControlValue = HeatSet
                        ' Any response other than All_Success is treated as a failure of this
                        ' step.
                        If Not (SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(CC) = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success) Then iResult = -1
                    End If
                Catch ex As Exception
                    iResult = -1
                End Try
                ' iResult is shared by all steps and never reset. Every failure exits immediately,
                ' so it is still 0 when each later step starts.
                If iResult <> 0 Then
                    SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(7) ThermostatCommand setting the heat setpoint failed.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Command_args.sender.SendData(Command_args.id & "|(7) ThermostatCommand setting the heat setpoint failed." & Chr(2))
                    Exit Sub
                End If
            End If

            'cool setpoint
            Try
                CoolSet = GetStringDouble(Command_args.dataArray(4))
            Catch ex As Exception
                CoolSet = -1
            End Try
            If CoolSet >= 0 Then
                Try
                    ' Same flow as the heat step, using the child with control subtype 2 and the
                    ' same value-20-then-50 clamping.
                    dvChild = GetThermChildDevice(dvRoot, CType(17, EFeatureType), CType(2, EThermostatControlFeatureSubType), CType(-1, EThermostatStatusFeatureSubType))
                    If dvChild IsNot Nothing Then
                        Dim CC As New HomeSeerAPI.CAPI.CAPIControl(dvChild.Ref(Nothing))
                        Dim vsp As HomeSeerAPI.VSVGPairs.VSPair = SyvoNia.Global_Vars2.hsiface.DeviceVSP_Get(dvChild.Ref(Nothing), 20, HomeSeerAPI.ePairStatusControl.Control)
                        If vsp Is Nothing Then vsp = SyvoNia.Global_Vars2.hsiface.DeviceVSP_Get(dvChild.Ref(Nothing), 50, HomeSeerAPI.ePairStatusControl.Control)
                        If vsp IsNot Nothing Then
                            If CoolSet < vsp.RangeStart Then CoolSet = vsp.RangeStart
                            If CoolSet > vsp.RangeEnd Then CoolSet = vsp.RangeEnd
                        End If
                        CC.ControlValue = CoolSet
                        If Not (SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(CC) = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success) Then iResult = -1
                    End If
                Catch ex As Exception
                    iResult = -1
                End Try
                If iResult <> 0 Then
                    SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(8) ThermostatCommand setting the cool setpoint failed.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Command_args.sender.SendData(Command_args.id & "|(8) ThermostatCommand setting the cool setpoint failed." & Chr(2))
                    Exit Sub
                End If
            End If

            'mode
            Try
                ' Mode, fan mode and hold mode are passed through as parsed integers, with no
                ' range clamping.
                ModeSet = GetStringNumber(Command_args.dataArray(5))
            Catch ex As Exception
                ModeSet = -1
            End Try
            ' Steps run in order, and earlier successful steps are not undone when this one fails.
            ' For example, a failed mode still leaves the new setpoints applied, and the client
            ' only receives error (9).
            If Not (ModeSet < 0) Then
                Try
                    dvChild = GetThermChildDevice(dvRoot, CType(17, EFeatureType), CType(3, EThermostatControlFeatureSubType), CType(-1, EThermostatStatusFeatureSubType))
                    If dvChild IsNot Nothing Then
                        Dim CC As New HomeSeerAPI.CAPI.CAPIControl(dvChild.Ref(Nothing))
                        CC.ControlValue = ModeSet
                        If Not (SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(CC) = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success) Then iResult = -1
                    End If
                Catch ex As Exception
                    iResult = -1
                End Try
                If iResult <> 0 Then
                    SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(9) ThermostatCommand setting the mode failed.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Command_args.sender.SendData(Command_args.id & "|(9) ThermostatCommand setting the mode failed." & Chr(2))
                    Exit Sub
                End If
            End If

            'fan mode
            Try
                ' Same pattern as the mode step, using index 6 and control subtype 4.
                FanMode = GetStringNumber(Command_args.dataArray(6))
            Catch ex As Exception
                FanMode = -1
            End Try
            If Not (FanMode < 0) Then
                Try
                    dvChild = GetThermChildDevice(dvRoot, CType(17, EFeatureType), CType(4, EThermostatControlFeatureSubType), CType(-1, EThermostatStatusFeatureSubType))
                    If dvChild IsNot Nothing Then
                        Dim CC As New HomeSeerAPI.CAPI.CAPIControl(dvChild.Ref(Nothing))
                        CC.ControlValue = FanMode
                        If Not (SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(CC) = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success) Then iResult = -1
                    End If
                Catch ex As Exception
                    iResult = -1
                End Try
                If iResult <> 0 Then
                    SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(10) ThermostatCommand setting the fan mode failed.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Command_args.sender.SendData(Command_args.id & "|(10) ThermostatCommand setting the fan mode failed." & Chr(2))
                    Exit Sub
                End If
            End If

            'hold mode
            Try
                ' Same pattern again, using index 7 and control subtype 15.
                HoldMode = GetStringNumber(Command_args.dataArray(7))
            Catch ex As Exception
                HoldMode = -1
            End Try
            If Not (HoldMode < 0) Then
                Try
                    dvChild = GetThermChildDevice(dvRoot, CType(17, EFeatureType), CType(15, EThermostatControlFeatureSubType), CType(-1, EThermostatStatusFeatureSubType))
                    If dvChild IsNot Nothing Then
                        Dim CC As New HomeSeerAPI.CAPI.CAPIControl(dvChild.Ref(Nothing))
                        CC.ControlValue = HoldMode
                        If Not (SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(CC) = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success) Then iResult = -1
                    End If
                Catch ex As Exception
                    iResult = -1
                End Try
                If iResult <> 0 Then
                    SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(11) ThermostatCommand setting the hold mode failed.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Command_args.sender.SendData(Command_args.id & "|(11) ThermostatCommand setting the hold mode failed." & Chr(2))
                    Exit Sub
                End If
            End If

        Catch ex As Exception
            ' Catches any exception not handled inside a step, including a non-numeric root
            ' reference. The detail goes only to the log, and the client gets a generic message.
            SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(12) ThermostatCommand failed - unhandled exception: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Command_args.sender.SendData(Command_args.id & "|(12) ThermostatCommand failed - see the HomeSeer log for more information." & Chr(2))
            Exit Sub
        End Try

        ' Reached only when no step exited early, including when every value was negative and
        ' nothing was changed.
        ReplySuccess(Command_args)
    End Sub

End Class

End Namespace
