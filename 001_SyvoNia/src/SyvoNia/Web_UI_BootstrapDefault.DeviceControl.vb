' Handles device-control postbacks for the page and keeps a per-session working copy of a device's
' display-priority list. ResetDevicePriorityTemp finds the device by ref in the session's device
' list. It rebuilds DisplayPriorityTemp from new cards copied from DisplayPriority, so edits to
' the temp list leave the saved cards unchanged. ControlDeviceLocal checks user access, then takes
' one of three paths from the posted form fields: a thermostat setpoint step, a control chosen by
' ref and index, or a bare value matched to a device control. Failures go to pageCommands, the
' monitor log or the console rather than to the caller.
Imports System.Collections.Specialized
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.Classes.Model.Devices

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    Private Sub ResetDevicePriorityTemp(ByVal ref As Integer, ByVal session_storage As String)
        Try

            ' Matching stops at the first device with this ref. If no device matches, nothing
            ' changes. Any exception is swallowed by the empty catch.
            For Each d In Global_UtilsHS4.functions.SessionsList(session_storage).Devices
                If d.ref = ref Then
                    ' The temp list is replaced even when DisplayPriority is Nothing, which leaves
                    ' it empty rather than stale.
                    d.DisplayPriorityTemp = New List(Of FeatureDisplayPriorityCard)
                    If d.DisplayPriority IsNot Nothing Then

                        For Each item In d.DisplayPriority
                            Dim new_card = New FeatureDisplayPriorityCard
                            new_card.Ref = item.Ref
                            new_card.DisplayType = item.DisplayType
                            d.DisplayPriorityTemp.Add(new_card)
                        Next

                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ControlDeviceLocal(ByVal [ref] As Integer, ByVal parts As NameValueCollection, ByVal session_storage As String)
        Try
            ' Users who pass CheckUserAccess at level 2 skip the page check. Other users need
            ' control page access, or they get a warning popup and the request ends.
            Dim accessLevel As Integer = 2
            If SyvoNia.Global_Utils.CheckUserAccess(accessLevel, Global_UtilsHS4.functions.state.UserName) Then
            Else
                If Not Global_Utils.CheckUserPageAccess(Global_UtilsHS4.functions.state.UserName, Scheduler.Users.ePAGE_ACCESS.ePAGE_ACCESS_CONTROL_ACCESS) Then
                    pageCommands.Add("popwarningmessage", "User does Not have control access, enable it In setup, users tab.")
                    Return
                End If
            End If


            If parts("action_thermostat") IsNot Nothing Then
                Dim ctrl As CAPI.CAPIControl = Nothing

                'get the correct control based on the control type (CAPI.CAPIControl)
                Dim dv As DeviceClass = Nothing
                ' Each action pair maps to the thermostat child feature for one setpoint. An
                ' unrecognised action leaves dv and ctrl Nothing, and processing falls through to
                ' the ccindex handling below.
                Select Case parts("action_thermostat")
                    Case "heatup", "heatdown"
                        dv = SyvoNia.Global_Vars2.HST_Server.GetThermChildDevice(Scheduler.Global_Utils.GetDeviceByRef(ref), EFeatureType.Thermostat, EThermostatControlFeatureSubType.HeatingSetPoint, -1)
                    Case "coolup", "cooldown"
                        dv = SyvoNia.Global_Vars2.HST_Server.GetThermChildDevice(Scheduler.Global_Utils.GetDeviceByRef(ref), EFeatureType.Thermostat, EThermostatControlFeatureSubType.CoolingSetPoint, -1)
                    Case "autochangeup", "autochangedown"
                        dv = SyvoNia.Global_Vars2.HST_Server.GetThermChildDevice(Scheduler.Global_Utils.GetDeviceByRef(ref), EFeatureType.Thermostat, EThermostatControlFeatureSubType.AutoChangeOverSetPoint, -1)
                End Select
                If dv IsNot Nothing Then

                    Dim feature As HsFeature = Scheduler.Util.Devices.Converters.ToModernFeature(dv)



                    Dim ctrls As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dv, True)
                    Dim controlToSend As StatusControl = Nothing
                    ' Only the first returned control is used, and its ControlValue is overwritten
                    ' below. Any action ending in "up" raises the setpoint and every other action
                    ' lowers it.
                    ctrl = ctrls(0)

                    If parts("action_thermostat").EndsWith("up") Then
                        If feature IsNot Nothing AndAlso feature.HasControlForUse(EControlUse.IncreaseSetpoint) Then
                            ' The feature's first IncreaseSetpoint control supplies the value to
                            ' send.
                            controlToSend = feature.GetFirstControlForUse(EControlUse.IncreaseSetpoint)
                        End If

                        If controlToSend IsNot Nothing Then
                            ctrl.ControlValue = controlToSend.TargetValue
                        Else
                            ' With no IncreaseSetpoint control, the setpoint steps by one from the
                            ' current value, so 20 becomes 21.
                            ctrl.ControlValue = dv.HSdevValue + 1
                        End If

                    Else

                        If feature IsNot Nothing AndAlso feature.HasControlForUse(EControlUse.DecreaseSetpoint) Then
                            controlToSend = feature.GetFirstControlForUse(EControlUse.DecreaseSetpoint)
                        End If

                        If controlToSend IsNot Nothing Then
                            ctrl.ControlValue = controlToSend.TargetValue
                        Else
                            ' Same fallback downwards, so 20 becomes 19.
                            ctrl.ControlValue = dv.HSdevValue - 1
                        End If

                    End If
                End If
                If ctrl IsNot Nothing Then
                    If CAPICode.CAPIControlHandler(ctrl) <> CAPI.CAPIControlResponse.All_Success Then
                        Global_Utils.WriteMon("Error", "CAPIControlHandler reports a failure To carry out a control command(aa) - see the log For more information.", "", 0, "HomeSeer", 0, True, 0, 0)
                    End If
                    ' Returning here means a thermostat action never also runs the ccindex or
                    ' value path, even when the handler reports a failure.
                    Exit Sub
                End If
            End If

            Dim cc_index As String = parts("ccindex")
            If cc_index IsNot Nothing Then
                ' A non-numeric ccindex throws into the outer catch, which asks the page to
                ' refresh.
                Dim ccIndex As Integer = Convert.ToInt32(cc_index)
                'it thinks it is a device pair
                Dim CC As CAPI.CAPIControl = Nothing
                Dim isError As Boolean = False

                Try

                    CC = CAPICode.CAPIGetControlByRefAndIndex([ref], ccIndex)
                Catch exg As Exception
                    Throw

                End Try

                ' A failed lookup is passed to the outer handler. A lookup that finds no control
                ' drops the request without a message.
                If CC Is Nothing Then
                    Return
                End If

                If CC.ControlType = Enums.CAPIControlType.Color_Picker Then
                    Dim tmp As String = parts("color")
                    ' Only the part before the first comma is kept and a leading "#" is removed,
                    ' so "#FF8800,1" becomes "FF8800". A missing color field throws on Contains
                    ' and ends in the outer catch.
                    If tmp.Contains(",") Then
                        tmp = tmp.Split(","c)(0)
                    End If
                    If tmp.StartsWith("#") Then
                        tmp = tmp.Substring(1)
                    End If
                    CC.ControlString = tmp
                ElseIf CC.ControlType = Enums.CAPIControlType.TextBox_Number Then
                    Try
                        CC.ControlValue = Convert.ToDouble(parts("textvalue"))
                    Catch ex As Exception
                        ' An unparseable number sets the flag, so no command is sent. The 0
                        ' written here is never dispatched.
                        isError = True
                        CC.ControlValue = 0
                    End Try
                ElseIf CC.ControlType = Enums.CAPIControlType.TextBox_String Then
                    CC.ControlString = parts("textvalue")
                Else
                    ' Range inputs read new_value and other inputs read value. If neither field is
                    ' present, the control is sent with whatever value the lookup returned.
                    If parts("type") IsNot Nothing AndAlso parts("type") = "range" Then
                        Dim new_value As Double = Convert.ToDouble(parts("new_value"))
                        CC.ControlValue = new_value
                    ElseIf parts("value") IsNot Nothing Then
                        CC.ControlValue = Convert.ToDouble(parts("value"))
                    End If

                End If


                If Not isError Then

                    If CAPICode.CAPIControlHandler(CC) <> CAPI.CAPIControlResponse.All_Success Then
                        Global_Utils.WriteMon("Error", "CAPIControlHandler reports a failure To carry out a control command(aa) - see the log For more information.", "", 0, "HomeSeer", 0, True, 0, 0)
                    End If

                End If
            Else
                ' Without ccindex, the posted value is matched against the device's controls and
                ' sent directly. A ref of 0, or an empty value, sends nothing.
                If Not Scheduler.Global_Utils.StringIsNullOrEmpty(parts("value")) Then
                    Dim val As Double = Convert.ToDouble(parts("value"))

                    If [ref] <> 0 Then
                        Dim ctrl As CAPI.CAPIControl
                        ctrl = Global_Utils.GetDeviceCAPIControlMatch(Scheduler.Global_Utils.GetDeviceByRef([ref]), val)
                        Exec.ControlDevice(ctrl, True)

                    End If

                End If
            End If
        Catch ex As Exception
            ' Any failure above asks the page to refresh and writes the message to the console.
            pageCommands.Add("REFRESH", "True")
            Console.WriteLine("Error In postBackProc For Default page: " + ex.Message)
        End Try
    End Sub

End Class
End Namespace
