' Handles HSTouch client requests to read and set HomeSeer device values and strings, move
' cameras, list and trigger events, and describe music plug-ins and their zones. Each handler
' receives a Command_Data holding the request id, the raw parameter text and the sending
' connection. Where needed it splits the parameters on the bar character, checks them, calls into
' hsiface or the camera and music lists, and answers through sender.SendData. Replies sent here
' start with the request id and a bar and end with Chr(2). Error replies use the same framing,
' with a message text in place of the data. Device writes go through the device's CAPI controls
' rather than setting values directly.
#Region "Usings"
Imports System.Net.Sockets
Imports Scheduler.VELBEVAN.Common
Imports Scheduler.VELBEVAN.PluginData
Imports HomeSeerAPI
Imports SyvoNia

#End Region

Namespace Scheduler.VELBEVAN
Partial Public Class HSTServer

#Region "Server Commands"

    ''' <summary>
    ''' Parses parms as a whole-number device reference and answers with that device's numeric value
    ''' as text; for example, parms " 42 " gives "id|" followed by device 42's value.
    ''' Convert.ToInt32 rejects non-numeric or fractional text, which gets an error reply instead.
    ''' Any later exception is only logged, so the client then gets no reply at all.
    ''' </summary>
    Protected Sub DeviceCommand_GetDeviceValue(Command_Args As Command_Data)
        Dim dv_ref As Integer
        Try
            Try
                dv_ref = Convert.ToInt32(Command_Args.parms.Trim)
            Catch e As Exception
                WriteMon("HSTouch Server", "Error in GetDeviceValue (Bad parameter):" & e.Message)
                Command_Args.sender.SendData(Command_Args.id & "|GetDeviceValue was given an invalid device reference parameter." & Chr(2))
                Exit Sub
            End Try

            ' Cleared so the reply carries only the value read below.
            Command_Args.sRet = ""

            Dim cds As Double

            cds = hsiface.DeviceValueEx(dv_ref)
            Command_Args.sRet = cds.ToString

            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

        Catch ex As Exception
            WriteMon("HSTouch Server Error", "Exception in GetDeviceValue: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Moves a named camera, where parms is "name|action"; for example, "Porch| Left " looks up
    ''' Porch and passes the action "left". The name is matched case-insensitively, first against
    ''' the Foscam list (taking its MAC) and then against the manual list (taking its CamID). The
    ''' identifier found, or an empty one if nothing matched, goes with the action to
    ''' FoscamAccess.PanCamera, whose Boolean result chooses between an error reply and
    ''' ReplySuccess.
    ''' </summary>
    Protected Sub CameraCommand(Command_Args As Command_Data)
        Dim camname As String = ""
        Dim camaction As String = ""
        Dim camMAC As String = ""
        Dim cam As FoscamFinder.CamDesc

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        If Command_Args.dataArray Is Nothing Then
            WriteMon("HSTouch Server Error", "SetDeviceString was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceString was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If

        ' UBound below 1 means fewer than two bar-separated fields, so the action part is missing.
        If UBound(Command_Args.dataArray) < 1 Then
            WriteMon("HSTouch Server Error", "SetDeviceString was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceString was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If

        Try
            camname = Command_Args.dataArray(0).Trim
        Catch ex As Exception
        End Try

        ' The first camera whose name matches ends the search.
        For Each de As DictionaryEntry In FoscamAccess.CamList
            cam = CType(de.Value, FoscamFinder.CamDesc)
            If cam.CamName.ToLower = camname.ToLower Then
                camMAC = cam.CamMAC
                Exit For
            End If
        Next

        ' An empty identifier means no Foscam camera matched, so the manual list is searched;
        ' there CamID takes the role of the MAC.
        If camMAC = "" Then
            ' Didn't find it in the Foscam list, look in the manual list
            For Each de As DictionaryEntry In ManualCameraAccess.CamList
                Dim camD As ManualCamera.CamDescManual

                camD = CType(de.Value, ManualCamera.CamDescManual)
                If camD.CamName.ToLower = camname.ToLower Then
                    camMAC = camD.CamID
                    Exit For
                End If
            Next

        End If

        Try
            camaction = Command_Args.dataArray(1).Trim.ToLower()
        Catch ex As Exception
            WriteMon("HSTouch Server Error", "CameraCommand was given an invalid command parameter.")
            Command_Args.sender.SendData(Command_Args.id & "|CameraCommand was given an invalid command parameter." & Chr(2))
            Exit Sub
        End Try

        If FoscamAccess.PanCamera(camaction, camMAC) Then
            ' ok result
        Else
            Command_Args.sender.SendData(Command_Args.id & "|Error attempting to control the camera" & Chr(2))
            Exit Sub
        End If

        ReplySuccess(Command_Args)

    End Sub

    ''' <summary>
    ''' Sends text to a device's color picker controls, where parms is "ref|text". The reference
    ''' goes through Val, so non-numeric text gives reference 0, and leading digits such as "17abc"
    ''' give 17. Each non-empty Color_Picker control gets the text as its ControlString and is run
    ''' through CAPIControlHandler. A handler failure is only logged, and ReplySuccess is sent
    ''' whether or not any control matched.
    ''' </summary>
    Protected Sub DeviceCommand_SetDeviceString(Command_Args As Command_Data)
        Dim dv_ref As Integer
        Dim ControlString As String
        Dim CControls As CAPI.CAPIControl()

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        If Command_Args.dataArray Is Nothing Then
            WriteMon("HSTouch Server Error", "SetDeviceString was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceString was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If

        If UBound(Command_Args.dataArray) < 1 Then
            WriteMon("HSTouch Server Error", "SetDeviceString was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceString was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If

        Try
            dv_ref = Val(Command_Args.dataArray(0).Trim)
        Catch ex As Exception
        End Try

        ControlString = ""

        Try
            ControlString = Command_Args.dataArray(1).Trim
        Catch ex As Exception
            WriteMon("HSTouch Server Error", "SetDeviceString was given an invalid device value parameter.")
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceString was given an invalid device value parameter." & Chr(2))
            Exit Sub
        End Try

        ' The loop has no Exit For, so a device with several color picker controls sends the same
        ' string to each of them.
        CControls = hsiface.CAPIGetControl(dv_ref)
        If (CControls IsNot Nothing) Then
            Dim Control As CAPI.CAPIControl

            For Each Control In CControls
                If Control Is Nothing Then Continue For

                If Control.ControlType = Enums.CAPIControlType.Color_Picker Then
                    Control.ControlString = ControlString
                    If (hsiface.CAPIControlHandler(Control) <> CAPI.CAPIControlResponse.All_Success) Then
                        WriteMon("Warning", "HSTouch was not able to control device with reference number " & dv_ref.ToString)
                    End If
                End If

            Next
        End If

        ReplySuccess(Command_Args)

    End Sub

    ''' <summary>
    ''' Sets a device through its CAPI controls, where parms is "ref|value" and both parts are read
    ''' with Val. The first control with a Range takes the value directly. If no control has a
    ''' Range, a value of 9000 toggles the device, and any other value runs the first control whose
    ''' ControlValue equals it. Handler failures are only logged, and ReplySuccess is sent on every
    ''' path that reaches the end, even when no control matched.
    ''' </summary>
    Protected Sub DeviceCommand_SetDeviceValue(Command_Args As Command_Data)
        Dim dv_ref As Integer
        Dim cds As Double
        Dim CControls As CAPI.CAPIControl()

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        If Command_Args.dataArray Is Nothing Then
            WriteMon("HSTouch Server Error", "SetDeviceValue was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceValue was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If

        If UBound(Command_Args.dataArray) < 1 Then
            WriteMon("HSTouch Server Error", "SetDeviceValue was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceValue was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If

        Try
            dv_ref = Val(Command_Args.dataArray(0).Trim)
        Catch ex As Exception
        End Try

        Try
            ' Val stops at the first non-numeric character, so "75%" gives 75 and "abc" gives 0. A
            ' value of 0 then selects a control whose value is 0 rather than producing an error
            ' reply.
            cds = Convert.ToDouble(Val((Command_Args.dataArray(1)).Trim))
        Catch ex As Exception
            WriteMon("HSTouch Server Error", "SetDeviceValue was given an invalid device value parameter.")
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceValue was given an invalid device value parameter." & Chr(2))
            Exit Sub
        End Try

        CControls = hsiface.CAPIGetControl(dv_ref)
        If (CControls IsNot Nothing) Then
            Dim ControlOK As Boolean = False
            Dim Control As CAPI.CAPIControl

            For Each Control In CControls
                If Control Is Nothing Then Continue For

                ' A ranged control, such as a dim level, accepts any value, so it wins even over
                ' the 9000 toggle code; ControlOK then skips the discrete-control search below.
                If Control.Range IsNot Nothing Then
                    Control.ControlValue = cds
                    If (hsiface.CAPIControlHandler(Control) <> CAPI.CAPIControlResponse.All_Success) Then
                        WriteMon("Warning", "HSTouch was not able to control device with reference number " & dv_ref.ToString)
                    End If
                    ControlOK = True

                    Exit For
                End If

            Next

            If ControlOK = False Then
                ' Toggle example: the device value is 100, with controls Off=0 (use _Off) and
                ' On=100 (use _On). The On control matches the current value, so the first _Off
                ' control is run. Starting from 0, the first _On control would be run instead.
                If cds = 9000.0 Then ' Toggle action
                    Dim dval As Double

                    ' The current value identifies which control stands for the present state; if
                    ' no control's ControlValue equals it, nothing is run.
                    dval = hsiface.DeviceValue(dv_ref)
                    For Each Control In CControls
                        If Control Is Nothing Then Continue For

                        If Control.ControlValue = dval Then
                            ' We have current control
                            If Control.ControlUse = ePairControlUse._On Or Control.ControlUse = ePairControlUse._Dim Then
                                ' Currently on or dimmed, turn it off
                                Dim TControl As CAPI.CAPIControl

                                For Each TControl In CControls
                                    If TControl Is Nothing Then Continue For
                                    If TControl.ControlUse = ePairControlUse._Off Then
                                        If (hsiface.CAPIControlHandler(TControl) <> CAPI.CAPIControlResponse.All_Success) Then
                                            WriteMon("Warning", "HSTouch was not able to control device with reference number " & dv_ref.ToString)
                                        End If
                                        ControlOK = True
                                        Exit For
                                    End If
                                Next
                            ElseIf Control.ControlUse = ePairControlUse._Off Then
                                Dim TControl As CAPI.CAPIControl

                                For Each TControl In CControls
                                    If TControl Is Nothing Then Continue For
                                    If TControl.ControlUse = ePairControlUse._On Then
                                        If (hsiface.CAPIControlHandler(TControl) <> CAPI.CAPIControlResponse.All_Success) Then
                                            WriteMon("Warning", "HSTouch was not able to control device with reference number " & dv_ref.ToString)
                                        End If
                                        ControlOK = True
                                        Exit For
                                    End If
                                Next
                            End If
                            ' Reached when the current control's use is not On, Dim or Off, or
                            ' when no control of the opposite use exists. In that case the labels
                            ' "on" and "off", compared case-insensitively, pick the opposite
                            ' control.
                            If ControlOK = False Then
                                If Control.Label.ToLower = "on" Then
                                    For Each TControl As CAPI.CAPIControl In CControls
                                        If TControl Is Nothing Then Continue For
                                        If TControl.Label.ToLower = "off" Then
                                            If (hsiface.CAPIControlHandler(TControl) <> CAPI.CAPIControlResponse.All_Success) Then
                                                WriteMon("Warning", "HSTouch was not able to control device with reference number " & dv_ref.ToString)
                                            End If
                                            Exit For
                                        End If
                                    Next
                                ElseIf Control.Label.ToLower = "off" Then
                                    For Each TControl As CAPI.CAPIControl In CControls
                                        If TControl Is Nothing Then Continue For
                                        If TControl.Label.ToLower = "on" Then
                                            If (hsiface.CAPIControlHandler(TControl) <> CAPI.CAPIControlResponse.All_Success) Then
                                                WriteMon("Warning", "HSTouch was not able to control device with reference number " & dv_ref.ToString)
                                            End If
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                            ' Only the first control matching the current value is considered.
                            Exit For
                        End If
                    Next
                Else
                    ' This is an exact Double comparison, so the value must equal a control's
                    ' ControlValue; the first match is run.
                    For Each Control In CControls
                        If Control Is Nothing Then Continue For

                        If Control.ControlValue = cds Then
                            If (hsiface.CAPIControlHandler(Control) <> CAPI.CAPIControlResponse.All_Success) Then
                                WriteMon("Warning", "HSTouch was not able to control device with reference number " & dv_ref.ToString)
                            End If
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        ReplySuccess(Command_Args)

    End Sub

    ''' <summary>
    ''' Lists every HomeSeer event as records separated by Chr(6), with one more Chr(6) after the
    ''' last record. Each record has seven fields separated by Chr(3): a literal 1, the event name,
    ''' the group name, the reference, two literal 0 fields and the last trigger time. For example,
    ''' events A (ref 5) and B (ref 7) give A's fields, Chr(6), B's fields, Chr(6).
    ''' </summary>
    Protected Sub EventCommand_GetAllEvents(Command_Args As Command_Data)
        WriteDebug("Got data from " & Command_Args.sender.Name & " : " & Command_Args.data)
        Try
            Dim evd As strEventData()
            Dim idx As Integer

            evd = hsiface.Event_Info_All

            For idx = 0 To evd.Length - 1

                With evd(idx)
                    ' Each record is built inside its own Try, and a failure is swallowed. That
                    ' can leave a record with fewer fields, and the loop goes on with the next
                    ' event.
                    Try

                        ' sRet is appended to, so a separator goes in only once sRet already holds
                        ' text. This puts Chr(6) between records without one before the first
                        ' record.
                        If Command_Args.sRet.Trim <> "" Then
                            Command_Args.sRet &= Chr(6)
                        End If
                        Command_Args.sRet &= "1" & Chr(3)
                        Command_Args.sRet &= .Event_Name & Chr(3)
                        Command_Args.sRet &= .GroupName & Chr(3)
                        Command_Args.sRet &= .Event_Ref.ToString & Chr(3)
                        Command_Args.sRet &= "0" & Chr(3)
                        Command_Args.sRet &= "0" & Chr(3)
                        Command_Args.sRet &= .Last_Triggered.ToString
                    Catch ex As Exception
                    End Try
                End With
            Next
            Command_Args.sRet &= Chr(6)

            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        Catch ex As Exception
            ' A failure outside a single record, such as Event_Info_All throwing, still sends a
            ' reply, with an empty payload.
            Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))

            WriteDebug("Exception in GetAllEvents: " & ex.Message)
            WriteMon("HSTouch Server", "Error getting events, do you have more than one event configured in HomeSeer?")
        End Try

    End Sub

    ''' <summary>
    ''' Triggers a HomeSeer event whose reference is the first bar-separated field. The numbered
    ''' messages (1), (2), (3) and (6) show which check failed. References below 1 are rejected
    ''' before HomeSeer is called.
    ''' </summary>
    Protected Sub EventCommand_TriggerEvent(Command_Args As Command_Data)
        Dim evtRef As Integer
        Dim retVal As Integer

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        If Command_Args.dataArray Is Nothing Then
            WriteMon("HSTouch Server Error", "(2) TriggerEvent was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|(2) TriggerEvent was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        Else
            If UBound(Command_Args.dataArray) < 0 Then
                WriteMon("HSTouch Server Error", "(1) TriggerEvent was not provided with a complete set of parameters.")
                Command_Args.sender.SendData(Command_Args.id & "|(1) TriggerEvent was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If
        End If

        Try
            ' Val makes " 12 " into 12 and "x" into 0, and 0 is then rejected by the check below.
            evtRef = CInt(Val(Command_Args.dataArray(0).Trim))
        Catch ex As Exception
            evtRef = 0
        End Try

        If evtRef < 1 Then
            WriteMon("HSTouch Server Error", "(3) TriggerEvent was passed an invalid event reference.")
            Command_Args.sender.SendData(Command_Args.id & "|(3) TriggerEvent was passed an invalid event reference." & Chr(2))
            Exit Sub
        End If

        ' An exception from the trigger call becomes 0, which is treated as a failure.
        Try
            retVal = CInt(hsiface.TriggerEventByRef(evtRef))
        Catch ex As Exception
            retVal = 0
        End Try
        ' retVal is compared to True as a number, so success needs it to equal -1, which is what
        ' CInt gives for a Boolean True. A value of 0, or any other value, gives the (6) reply.
        If (retVal <> True) Then
            WriteMon("HSTouch Server Error", "(6) TriggerEvent failed.")
            Command_Args.sender.SendData(Command_Args.id & "|(6) TriggerEvent failed." & Chr(2))
        Else
            ReplySuccess(Command_Args)
        End If

    End Sub

    ''' <summary>
    ''' Get_Music_Plugs refreshes MusicPlugs and MusicAPIs before they are read. If either list is
    ''' Nothing, the method returns without any reply, and with no APIs the reply is "id|0|0".
    ''' Otherwise the reply is "id|plugCount|apiCount|entries", where each entry is
    ''' APIName/PINum/APINum/PIName and entries are joined by bars. For example, one plug with two
    ''' APIs could give "id|1|2|Player/0/1/Den|Player/0/2/Den".
    ''' </summary>
    Protected Sub MusicCommand_MusicCount(Command_Args As Command_Data)
        Dim m_Plug As clsMusicAPIHold

        Get_Music_Plugs()
        If MusicPlugs Is Nothing Or MusicAPIs Is Nothing Then
            Exit Sub
        End If
        If MusicAPIs.Count = 0 Then
            Command_Args.sender.SendData(Command_Args.id & "|0|0" & Chr(2))
            Exit Sub
        End If

        Try
            If (MusicAPIs.Count < 1) Then
                Command_Args.sender.SendData(Command_Args.id & "|" & MusicPlugs.Count.ToString & "|" & MusicAPIs.Count.ToString & Chr(2))
            Else
                Dim aname As String = ""

                For idx As Integer = 0 To MusicAPIs.Count - 1
                    m_Plug = CType(MusicAPIs.GetByIndex(idx), clsMusicAPIHold)
                    ' Nothing entries are skipped, but apiCount in the reply still counts them.
                    If Not (m_Plug Is Nothing) Then
                        Dim m_APIName As String = m_Plug.APIName
                        ' The first entry has no leading bar; each later entry is prefixed with
                        ' one.
                        If (aname.Trim = "") Then
                            aname = m_APIName & "/" & m_Plug.PINum.ToString & "/" & m_Plug.APINum & "/" & m_Plug.PIName
                        Else
                            aname = aname & "|" & m_APIName & "/" & m_Plug.PINum.ToString & "/" & m_Plug.APINum & "/" & m_Plug.PIName
                        End If
                    End If
                Next

                Command_Args.sender.SendData(Command_Args.id & "|" & MusicPlugs.Count.ToString & "|" & MusicAPIs.Count.ToString & "|" & aname & Chr(2))
            End If
        Catch ex As Exception
            ' On failure the reply falls back to the same zero-count form as the empty case.
            Command_Args.sender.SendData(Command_Args.id & "|0|0" & Chr(2))
            WriteMon("HSTouch Server Warning", "Could not execute remote command MusicCount: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reports the zones of one music plug-in, picked by the index in parts(1), not the bar-split
    ''' parms, through MusicPlugs.GetByIndex. The reply is "id|count|names" with the names joined by
    ''' "//"; for example, zones Kitchen and Den give "id|2|Kitchen//Den". When the index, plug,
    ''' count or names can't be obtained, the names field is a single space, giving "id|0| " or
    ''' "id|count| ".
    ''' </summary>
    Protected Sub MusicCommand_MusicZoneCount(Command_Args As Command_Data)
        Dim vaIdx As Integer
        Dim msPlug As MusicPlug
        Dim zCnt As Integer

        Try
            vaIdx = CInt(Val(Command_Args.parts(1).Trim))
        Catch ex As Exception
            vaIdx = -1
        End Try

        If (vaIdx < 0) Then
            Command_Args.sender.SendData(Command_Args.id & "|0| " & Chr(2))
            Exit Sub
        End If
        ' A fresh MusicPlug is created first so that msPlug still exists if the lookup throws,
        ' such as for an index past the end. Its MZone is then set to Nothing, which the next
        ' check turns into the empty reply.
        msPlug = New MusicPlug
        Try
            msPlug = CType(MusicPlugs.GetByIndex(vaIdx), MusicPlug)
        Catch ex As Exception
            msPlug.MZone = Nothing
        End Try
        If (msPlug.MZone Is Nothing) Then
            Command_Args.sender.SendData(Command_Args.id & "|0| " & Chr(2))
            Exit Sub
        End If
        Try
            ' The count is read before the names, and a count below 1 ends the request without
            ' asking for names.
            zCnt = CInt(msPlug.MZone.GetZoneCount)
        Catch ex As Exception
            zCnt = 0
        End Try
        If (zCnt < 1) Then
            Command_Args.sender.SendData(Command_Args.id & "|" & zCnt.ToString & "| " & Chr(2))
            Exit Sub
        End If
        Dim zNames() As String
        Try
            zNames = msPlug.MZone.GetZoneNames
        Catch ex As Exception
            zNames = Nothing
        End Try
        If (zNames Is Nothing) Then
            Command_Args.sender.SendData(Command_Args.id & "|" & zCnt.ToString & "| " & Chr(2))
            Exit Sub
        End If
        ' Joining with "//" puts the whole list of names in the third bar-separated field of the
        ' reply.
        Dim fString As String = Join(zNames, "//")
        Command_Args.sender.SendData(Command_Args.id & "|" & zCnt.ToString & "|" & fString & Chr(2))

    End Sub

#End Region


End Class
End Namespace
