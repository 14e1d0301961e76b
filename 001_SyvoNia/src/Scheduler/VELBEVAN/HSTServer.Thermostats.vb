' Answers thermostat requests from connected clients and supplies the per-feature lookups behind
' them. A thermostat is a parent root device whose associated child devices each carry one
' feature, identified by the Type and SubType that PluginLegacyTypeUtil.ToModernType derives from
' the legacy device type. ThermCommand_GetAllThermostats lists the roots as delimited records and
' stores a thermostat number in each root's extra data. ThermCommand_GetThermostatInfo returns the
' current values for one thermostat and records a subscription item under a key built from the
' request. The remaining functions scan a root's children for the first match on a Type and
' SubType pair. Every reply is framed as the request id, a pipe, the payload and a trailing
' Chr(2).
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Web
Imports Scheduler
Imports Scheduler.Classes
Imports SyvoNia
Imports System.Net.WebUtility


Namespace Scheduler.VELBEVAN
    Partial Public Class HSTServer

#Region "Thermostat control Commands"

        ''' <summary>
        ''' Lists every thermostat root visible to the requesting user and sends the list as one
        ''' reply. It makes two passes over the device enumeration: the first only decides how
        ''' missing numbers will be assigned, and the second emits one record per root of modern
        ''' Type 8. The whole body runs under ThermCommandLock, so two callers holding that lock
        ''' cannot assign and save numbers at the same time.
        ''' </summary>
        Protected Sub ThermCommand_GetAllThermostats(Command_Args As Command_Data)

            ' Accumulates the reply: records are separated by Chr(5), fields within a record by
            ' Chr(3), and each record ends with Chr(6).
            Dim Data As String = ""
            SyncLock ThermCommandLock
                ' Becomes True once any thermostat root is found that already carries a stored
                ' "thermNumber1"; the second pass reads it to choose how unnumbered roots get
                ' their number.
                Dim HasThermCluster As Boolean = False
                Dim HasCool As Boolean
                Dim HasMode As Boolean
                Dim hasHold As Boolean
                Dim HasOperating As Boolean
                ' Next sequential number, used only when no root holds a stored number; starts at
                ' 1 and advances only when a number is actually handed out.
                Dim thermnum As Integer
                Dim dv As DeviceClass
                Dim dv2 As DeviceClass
                Try
                    WriteDebug("Got data from " & Command_Args.sender.Name & " : " & Command_Args.data)
                    thermnum = 1
                    Dim e As clsDeviceEnumeration
                    e = GetDeviceEnumerator(Command_Args.sender.user)
                    ' A Nothing enumerator skips both passes, leaving Data empty so the reply
                    ' becomes "NONE".
                    If e Is Nothing Then
                    Else
                        For Each dvroot As DeviceClass In e.LocalCopy

                            dv = dvroot
                            ' A root counts toward HasThermCluster when it is either ApiType 512
                            ' with Type 8 or reports the Thermostat device API, and its extra data
                            ' already holds "thermNumber1". Missing extra data or a missing number
                            ' jumps to the next device, which also skips the second test for the
                            ' same device.
                            If dv.Relationship(Nothing) = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                                Dim mdt = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType)
                                If CInt(mdt.ApiType) = 512 And mdt.Type = 8 Then
                                    Dim extra As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dv.PlugExtraData_Get(Nothing)
                                    If extra Is Nothing Then Continue For
                                    Dim tnumo As Object = extra.GetNamed("thermNumber1")
                                    If tnumo Is Nothing Then Continue For
                                    HasThermCluster = True
                                End If
                                If dv.DeviceType_Get(Nothing).Device_API = HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat Then
                                    Dim extra As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dv.PlugExtraData_Get(Nothing)
                                    If extra Is Nothing Then Continue For
                                    Dim tnumo As Object = extra.GetNamed("thermNumber1")
                                    If tnumo Is Nothing Then Continue For
                                    HasThermCluster = True
                                End If
                            End If
                        Next

                        e = GetDeviceEnumerator(Command_Args.sender.user)

                        'send later when done
                        Dim savereq = False
                        For Each dvroot2 As DeviceClass In e.LocalCopy

                            dv = dvroot2
                            ' The second pass selects roots on modern Type 8 alone, unlike the
                            ' first pass, which also accepted the Thermostat device API.
                            If dv.Relationship(Nothing) = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                                If HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType).Type = 8 Then
                                    ' The flags are declared outside the loop, so they must be
                                    ' reset for each root or one thermostat's capabilities would
                                    ' carry into the next record.
                                    HasCool = False
                                    HasMode = False
                                    hasHold = False
                                    HasOperating = False

                                    ' Capabilities come from the root's children: Type 17 SubType
                                    ' 2, 3 and 15 are the children GetCoolSet, GetModeSet and
                                    ' GetHoldMode read, and Type 16 SubType 6 is the one
                                    ' GetOperating reads. Children whose ref cannot be resolved
                                    ' are ignored.
                                    For Each d As Integer In dv.AssociatedDevices(Nothing)
                                        dv2 = GetDeviceByRefLocal(d)
                                        If dv2 IsNot Nothing Then
                                            Dim mdt2 = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType)
                                            If mdt2.Type = 17 Then
                                                Select Case mdt2.SubType
                                                    Case 2
                                                        HasCool = True
                                                    Case 3
                                                        HasMode = True
                                                    Case 15
                                                        hasHold = True
                                                End Select
                                            End If
                                            If mdt2.Type = 16 Then
                                                Select Case mdt2.SubType
                                                    Case 6
                                                        HasOperating = True
                                                End Select
                                            End If
                                        End If
                                    Next

                                    ' The separator goes before every record except the first, so
                                    ' a single thermostat produces no Chr(5).
                                    If Data <> "" Then Data &= Chr(5)
                                    Data &= dv.Ref(Nothing).ToString & Chr(3)
                                    Data &= dv.Name(Nothing) & Chr(3)
                                    Data &= dv.Location(Nothing) & Chr(3)
                                    Dim extra As HomeSeerAPI.PlugExtraData.clsPlugExtraData = dv.PlugExtraData_Get(Nothing)
                                    ' A root without extra data gets a new empty container, so a
                                    ' number can still be assigned and stored.
                                    If extra Is Nothing Then extra = New HomeSeerAPI.PlugExtraData.clsPlugExtraData
                                    Dim tnumo As Object = extra.GetNamed("thermNumber1")

                                    Dim tnum As Integer
                                    Dim changed As Boolean = False
                                    ' An existing stored value is reused as is. Otherwise, if the
                                    ' first pass found any stored number, the root's own ref
                                    ' becomes its number; if not, the running counter is used.
                                    ' Example: with no stored numbers anywhere, roots met in order
                                    ' get 1, 2, 3. If some root already holds a number, a new root
                                    ' with ref 345 gets 345.
                                    If tnumo Is Nothing Then
                                        'assign
                                        If HasThermCluster Then
                                            tnum = dv.Ref(Nothing)
                                        Else
                                            tnum = thermnum
                                            thermnum += 1
                                        End If
                                        changed = True
                                    Else
                                        ' A stored value that CInt cannot convert throws, which
                                        ' ends the listing through the exception handler below.
                                        tnum = CInt(tnumo)
                                    End If
                                    ' Only roots that have just received a number are written
                                    ' back, and each of them marks the save as required.
                                    If changed Then
                                        extra.RemoveNamed("thermNumber1")
                                        extra.AddNamed("thermNumber1", tnum)
                                        dv.PlugExtraData_Set(Nothing) = extra
                                        savereq = True

                                    End If
                                    ' After ref, name and location, the record has a fixed layout.
                                    ' It holds the thermostat number, then "1" Chr(4) "1" as a
                                    ' constant pair, then the cool, mode and hold flags as True or
                                    ' False. Two constant "False" fields, the operating flag and a
                                    ' closing "0" follow. Example: ref 12 named Hall in Lobby,
                                    ' with number 1 and only cool and mode children, gives
                                    ' 12,Hall,Lobby,1,1[4]1,True,True,False,False,False,False,0.
                                    ' Each comma stands for Chr(3), and the record ends with
                                    ' Chr(6).
                                    Data &= tnum.ToString & Chr(3)
                                    Data &= "1" & Chr(4)
                                    Data &= "1" & Chr(3)
                                    Data &= HasCool.ToString & Chr(3)
                                    Data &= HasMode.ToString & Chr(3)
                                    Data &= hasHold.ToString & Chr(3)
                                    Data &= "False" & Chr(3)
                                    Data &= "False" & Chr(3)
                                    Data &= HasOperating.ToString & Chr(3)
                                    Data &= "0" & Chr(6)
                                End If
                            End If
                        Next
                        ' One save after the loop persists every number assigned during this call.
                        If savereq Then
                            hsiface.SaveEventsDevices()
                        End If

                        Command_Args.sRet = ""
                    End If

                    ' An empty list, including the case where no enumerator was returned, is
                    ' reported as "NONE" rather than as an empty payload.
                    If Data = "" Then
                        Command_Args.sRet = "NONE"
                    Else
                        Command_Args.sRet = Data
                    End If

                    ' This is debug output only. Control characters are shown as bracketed codes
                    ' so the record structure is readable in the log, and the reply itself is
                    ' unchanged.
                    If gDebugHSTouch Then
                        Dim tmpStr As String = Data
                        tmpStr = tmpStr.Replace(Chr(3), "[3]")
                        tmpStr = tmpStr.Replace(Chr(4), "[4]")
                        tmpStr = tmpStr.Replace(Chr(2), "[2]")
                        tmpStr = tmpStr.Replace(Chr(6), "[6]")
                        tmpStr = tmpStr.Replace(Chr(5), "[5]")
                        WriteDebug("SendToClient ThermInfo  Data:" & tmpStr)
                    End If

                    Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                Catch ex As Exception
                    ' The client still gets a framed reply on failure, carrying whatever sRet held
                    ' when the exception occurred, which may be empty. Leaving with Exit Sub from
                    ' inside the SyncLock block releases the lock.
                    Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                    WriteDebug("Exception in GetAllThermostats: " & ex.Message & "->" & ex.StackTrace)
                    Exit Sub
                End Try

            End SyncLock

        End Sub

        ''' <summary>
        ''' Returns the current state of one thermostat. Parameters arrive as root ref, thermostat
        ''' number and sensor number, separated by pipes. A request that cannot be resolved is
        ''' answered with "NOSTAT", and an unexpected exception with "ERROR".
        ''' </summary>
        Protected Sub ThermCommand_GetThermostatInfo(Command_Args As Command_Data)
            Try
                ' If splitting fails, dataArray is left as Nothing and the request is answered
                ' with NOSTAT just below.
                Command_Args.dataArray = Split(Command_Args.parms, "|")
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try

            Try

                If Command_Args.dataArray Is Nothing Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & Chr(2))
                    Exit Sub
                End If
                ' Fewer than three fields cannot name a thermostat and a sensor; for example
                ' "345|1" has two fields and gets NOSTAT.
                If Command_Args.dataArray.Length < 3 Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & Chr(2))
                    Exit Sub
                End If

                Command_Args.sRet = ""

                Dim tstatnumber As Integer = -1
                Dim sensornumber As Integer = -1
                Dim dvroot As Classes.DeviceClass
                'get thermostat

                Try
                    ' The first field must parse as the integer ref of an existing device. A
                    ' non-numeric value throws inside Convert.ToInt32 and is treated the same as
                    ' an unknown ref.
                    dvroot = GetDeviceByRefLocal(Convert.ToInt32(Command_Args.dataArray(0)))
                Catch ex As Exception
                    dvroot = Nothing
                End Try

                If dvroot Is Nothing Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & Chr(2))
                    Exit Sub
                End If


                ' Only the thermostat number is range-checked below, where it must be at least 1;
                ' the sensor number is passed on as GetStringNumber returns it.
                tstatnumber = GetStringNumber(Command_Args.dataArray(1))

                sensornumber = GetStringNumber(Command_Args.dataArray(2))

                If tstatnumber < 1 Then
                    Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & Chr(2))
                    Exit Sub
                End If
                'get values

                Dim tstat As New ThermostatSubscriptionItem
                ' The item remembers the requesting connection, and PluginName holds the trimmed
                ' first field, which is the root ref as text.
                tstat.ConnectionID = Command_Args.sender.ConnectionID
                tstat.PluginName = Command_Args.dataArray(0).Trim
                tstat.ThermostatNumber = tstatnumber
                tstat.SensorNumber = sensornumber
                ' The key joins the three identifiers with "~". Example: root "345" with
                ' thermostat number 1 and sensor number 0 gives the key "345~1~0".
                tstat.KeyValue = tstat.PluginName & "~" & tstat.ThermostatNumber.ToString & "~" & tstat.SensorNumber.ToString

                ' Values are fetched for this request using the same plugin name, thermostat
                ' number and sensor number that make up the key.
                Dim tinfo As ThermostatInfo = ThermCommand_RefreshThermostatInfo(tstat.PluginName, tstat.ThermostatNumber, tstat.SensorNumber)

                ' The payload is twelve Chr(3)-separated fields in this fixed order, with no
                ' separator after the last one (IsOperating). Fields are identified only by
                ' position, so inserting one shifts every later field.
                With tinfo
                    Command_Args.sRet &= .PluginName & Chr(3)
                    Command_Args.sRet &= .ThermostatNumber & Chr(3)
                    Command_Args.sRet &= .SensorNumber & Chr(3)

                    Command_Args.sRet &= .CurrentTemp.ToString & Chr(3)
                    Command_Args.sRet &= .HeatSet.ToString & Chr(3)
                    Command_Args.sRet &= .CoolSet.ToString & Chr(3)
                    Command_Args.sRet &= .ModeSet.ToString & Chr(3)
                    Command_Args.sRet &= .FanMode.ToString & Chr(3)
                    Command_Args.sRet &= .HoldMode.ToString & Chr(3)
                    Command_Args.sRet &= .CurrentMode.ToString & Chr(3)
                    Command_Args.sRet &= .CurrentFan.ToString & Chr(3)

                    Command_Args.sRet &= .IsOperating.ToString

                End With
                Console.WriteLine("STAT: " & Command_Args.sRet)
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                ' The item is added only after the reply has been sent, and only if its key is
                ' absent. A repeat request for the same thermostat and sensor, even from another
                ' connection, keeps the first item and its ConnectionID.
                If Not ThermostatSubscriptions.Contains(tstat.KeyValue) Then
                    ThermostatSubscriptions.Add(tstat.KeyValue, tstat)
                End If
                tstat = Nothing
            Catch ex As Exception
                ' Any failure after parsing is logged through WriteMon and answered with "ERROR".
                ' A failure before the subscription step leaves nothing recorded.
                WriteMon("HSTouch Server Error", "Exception in GetThermostatInfo: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & Chr(2))
            End Try

        End Sub


        ''' <summary>
        ''' Returns the first associated child whose modern Type equals ThermFeatureType and whose
        ''' SubType matches the requested subtype, or Nothing if none does. The control subtype is
        ''' tried first; the status subtype is consulted only when the control subtype is -1, so it
        ''' is ignored whenever both are given. With both set to -1, no child can match.
        ''' </summary>
        Public Function GetThermChildDevice(ByRef dvRoot As DeviceClass, ByVal ThermFeatureType As HomeSeer.PluginSdk.Devices.Identification.EFeatureType, ByVal ThermControlSubType As HomeSeer.PluginSdk.Devices.Identification.EThermostatControlFeatureSubType, ByVal ThermStatusSubType As HomeSeer.PluginSdk.Devices.Identification.EThermostatStatusFeatureSubType) As DeviceClass

            For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                Dim dv2 As DeviceClass = Nothing
                dv2 = GetDeviceByRefLocal(d)
                If dv2 Is Nothing Then Continue For
                Dim mdt = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType)

                If ThermFeatureType = mdt.Type Then
                    If ThermControlSubType <> -1 Then

                        If mdt.SubType = ThermControlSubType Then
                            Return dv2
                        End If

                    ElseIf ThermStatusSubType <> -1 Then
                        If mdt.SubType = ThermStatusSubType Then
                            Return dv2
                        End If
                    End If

                End If

            Next
            Return Nothing

        End Function

        ''' <summary>
        ''' Returns the value of the first child with modern Type 16 SubType 0, or 0 when there is
        ''' none. A caller cannot tell a missing child from a real reading of 0. GetTempString reads
        ''' the same child as text.
        ''' </summary>
        Public Function GetTemp(ByRef dvRoot As DeviceClass) As Double

            For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                Dim dv2 As DeviceClass = Nothing
                dv2 = GetDeviceByRefLocal(d)
                If dv2 Is Nothing Then Continue For
                Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).Type
                    Case 16
                        Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).SubType
                            Case 0
                                Dim status As HomeSeerAPI.CAPI.CAPIStatus = CAPIGetStatus(dv2.HSRef)
                                Return dv2.HSdevValue
                        End Select
                End Select

            Next
            Return 0
        End Function

        ''' <summary>
        ''' Returns the same child GetTemp reads, as the status text CAPIGetStatus returns for it.
        ''' "?" marks a root without such a child, unlike GetHeatSetString and GetCoolSetString,
        ''' which return an empty string.
        ''' </summary>
        Public Function GetTempString(ByRef dvRoot As DeviceClass) As String

            For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                Dim dv2 As DeviceClass = Nothing
                dv2 = GetDeviceByRefLocal(d)
                If dv2 Is Nothing Then Continue For
                Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).Type
                    Case 16
                        Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).SubType
                            Case 0
                                Return CAPIGetStatus(dv2.HSRef).Status
                        End Select
                End Select

            Next
            Return "?"
        End Function

        ''' <summary>
        ''' True when the root with this ref has a Type 17 SubType 1 child, the child GetHeatSet
        ''' reads. The root is fetched with GetDeviceByRef while children use GetDeviceByRefLocal.
        ''' An unknown ref, or any exception during the scan, gives False.
        ''' </summary>
        Public Function ThermSupportsHeatSetpoint(ByVal rootref As Integer) As Boolean
            Try
                Dim dvRoot As DeviceClass = GetDeviceByRef(rootref)
                If dvRoot Is Nothing Then Return False
                For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                    Dim dv2 As DeviceClass = Nothing
                    dv2 = GetDeviceByRefLocal(d)
                    If dv2 Is Nothing Then Continue For
                    Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).Type
                        Case 17
                            Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).SubType
                                Case 1
                                    Return True
                            End Select
                    End Select

                Next

            Catch ex As Exception

            End Try
            Return False
        End Function
        ''' <summary>
        ''' Makes the same existence test as ThermSupportsHeatSetpoint, but for Type 17 SubType 10,
        ''' the child GetHeatAutoChangeOverSet reads.
        ''' </summary>
        Public Function ThermSupportsAutoChangeOverSetpoint(ByVal rootref As Integer) As Boolean
            Try
                Dim dvRoot As DeviceClass = GetDeviceByRef(rootref)
                If dvRoot Is Nothing Then Return False
                For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                    Dim dv2 As DeviceClass = Nothing
                    dv2 = GetDeviceByRefLocal(d)
                    If dv2 Is Nothing Then Continue For
                    Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).Type
                        Case 17
                            Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).SubType
                                Case 10
                                    Return True
                            End Select
                    End Select

                Next

            Catch ex As Exception

            End Try
            Return False
        End Function
        ''' <summary>
        ''' Returns the value of the first Type 17 SubType 1 child, or 0 when none exists. Pair it
        ''' with ThermSupportsHeatSetpoint to tell a missing setpoint from a setpoint of 0.
        ''' </summary>
        Public Function GetHeatSet(ByRef dvRoot As DeviceClass) As Double
            Dim dv As DeviceClass
            For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                dv = GetDeviceByRefLocal(d)
                If dv Is Nothing Then Continue For
                Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType).Type
                    Case 17
                        Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType).SubType
                            Case 1
                                Return dv.HSdevValue
                        End Select
                End Select

            Next
            Return 0
        End Function
        ''' <summary>
        ''' Returns the status text of the heat setpoint child, or an empty string when there is
        ''' none. The status is requested with the ref from the association list, the same ref that
        ''' resolved to that child.
        ''' </summary>
        Public Function GetHeatSetString(ByRef dvRoot As DeviceClass) As String

            For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                Dim dv2 As DeviceClass = Nothing
                dv2 = GetDeviceByRefLocal(d)
                If dv2 Is Nothing Then Continue For
                Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).Type
                    Case 17
                        Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).SubType
                            Case 1
                                Return CAPIGetStatus(d).Status
                        End Select
                End Select

            Next
            Return ""
        End Function

        ''' <summary>
        ''' Returns the value of the first Type 17 SubType 10 child, or 0 when absent.
        ''' ThermSupportsAutoChangeOverSetpoint reports whether that child exists.
        ''' </summary>
        Public Function GetHeatAutoChangeOverSet(ByRef dvRoot As DeviceClass) As Double

            For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                Dim dv2 As DeviceClass = Nothing
                dv2 = GetDeviceByRefLocal(d)
                If dv2 Is Nothing Then Continue For
                Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).Type
                    Case 17
                        Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).SubType
                            Case 10
                                Return dv2.HSdevValue
                        End Select
                End Select

            Next
            Return 0
        End Function

        ''' <summary>
        ''' Makes the existence test for Type 17 SubType 2, the child GetCoolSet and
        ''' GetCoolSetString read and the one that sets HasCool in the thermostat list.
        ''' </summary>
        Public Function ThermSupportsCoolSetpoint(ByVal rootref As Integer) As Boolean
            Try
                Dim dvRoot As DeviceClass = GetDeviceByRef(rootref)
                If dvRoot Is Nothing Then Return False
                For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                    Dim dv2 As DeviceClass = Nothing
                    dv2 = GetDeviceByRefLocal(d)
                    If dv2 Is Nothing Then Continue For
                    Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).Type
                        Case 17
                            Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).SubType
                                Case 2
                                    'cooling
                                    Return True
                            End Select
                    End Select

                Next

            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' Returns the value of the first Type 17 SubType 2 child, or 0 when absent; use
        ''' ThermSupportsCoolSetpoint to tell the two apart.
        ''' </summary>
        Public Function GetCoolSet(ByRef dvRoot As DeviceClass) As Double


            For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                Dim dv2 As DeviceClass = Nothing
                dv2 = GetDeviceByRefLocal(d)
                If dv2 Is Nothing Then Continue For
                Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).Type
                    Case 17
                        Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).SubType
                            Case 2
                                'cooling
                                Dim status As HomeSeerAPI.CAPI.CAPIStatus = CAPIGetStatus(d)
                                Return dv2.HSdevValue
                        End Select
                End Select

            Next
            Return 0
        End Function
        ''' <summary>
        ''' Returns the status text of the Type 17 SubType 2 child, or an empty string when absent.
        ''' </summary>
        Public Function GetCoolSetString(ByRef dvRoot As DeviceClass) As String


            For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                Dim dv2 As DeviceClass = Nothing
                dv2 = GetDeviceByRefLocal(d)
                If dv2 Is Nothing Then Continue For
                Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).Type
                    Case 17
                        Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).SubType
                            Case 2
                                'cooling
                                Return CAPIGetStatus(d).Status
                        End Select
                End Select

            Next
            Return ""
        End Function

        ''' <summary>
        ''' Makes the existence test for Type 17 SubType 3, the child GetModeSet reads and the one
        ''' that sets HasMode in the thermostat list.
        ''' </summary>
        Public Function ThermSupportsMode(ByVal rootref As Integer) As Boolean
            Try
                Dim dvRoot As DeviceClass = GetDeviceByRef(rootref)
                If dvRoot Is Nothing Then Return False
                For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                    Dim dv2 As DeviceClass = Nothing
                    dv2 = GetDeviceByRefLocal(d)
                    If dv2 Is Nothing Then Continue For
                    Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).Type
                        Case 17
                            Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).SubType
                                Case 3
                                    Return True
                            End Select
                    End Select

                Next

            Catch ex As Exception

            End Try
            Return False
        End Function
        ''' <summary>
        ''' Returns the value of the first Type 17 SubType 3 child as an Integer, or 0 when absent.
        ''' CInt rounds halves to even, so a stored 2.5 becomes 2 and 3.5 becomes 4. GetCurrentMode
        ''' also relies on this value as its fallback.
        ''' </summary>
        Public Function GetModeSet(ByRef dvRoot As DeviceClass) As Integer
            Dim dv As DeviceClass
            For Each d As Integer In dvRoot.AssociatedDevices(Nothing)

                dv = GetDeviceByRefLocal(d)
                If dv Is Nothing Then Continue For
                Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType).Type
                    Case 17
                        Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType).SubType
                            Case 3
                                Return CInt(dv.HSdevValue)
                        End Select
                End Select
            Next
            Return 0
        End Function
        ''' <summary>
        ''' Makes the existence test for Type 17 SubType 4, the child GetFanMode reads.
        ''' </summary>
        Public Function ThermSupportsFan(ByVal rootref As Integer) As Boolean
            Try
                Dim dvRoot As DeviceClass = GetDeviceByRef(rootref)
                If dvRoot Is Nothing Then Return False
                For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                    Dim dv2 As DeviceClass = Nothing
                    dv2 = GetDeviceByRefLocal(d)
                    If dv2 Is Nothing Then Continue For
                    Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).Type
                        Case 17
                            Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).SubType
                                Case 4
                                    Return True
                            End Select
                    End Select

                Next

            Catch ex As Exception

            End Try
            Return False
        End Function
        ''' <summary>
        ''' Returns the value of the first Type 17 SubType 4 child, rounded by CInt, or 0 when
        ''' absent.
        ''' </summary>
        Public Function GetFanMode(ByRef dvRoot As DeviceClass) As Integer
            Dim dv As DeviceClass
            For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                dv = GetDeviceByRefLocal(d)
                If dv Is Nothing Then Continue For
                Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType).Type
                    Case 17
                        Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType).SubType
                            Case 4
                                Return CInt(dv.HSdevValue)
                        End Select
                End Select
            Next
            Return 0
        End Function

        ''' <summary>
        ''' Returns the value of the first Type 17 SubType 15 child, the one that sets hasHold in
        ''' the thermostat list, rounded by CInt, or 0 when absent.
        ''' </summary>
        Public Function GetHoldMode(ByRef dvRoot As DeviceClass) As Integer
            Dim dv As DeviceClass
            For Each d As Integer In dvRoot.AssociatedDevices(Nothing)

                dv = GetDeviceByRefLocal(d)
                If dv Is Nothing Then Continue For
                Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType).Type
                    Case 17
                        Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType).SubType
                            Case 15
                                Return CInt(dv.HSdevValue)
                        End Select
                End Select
            Next
            Return 0
        End Function
        ''' <summary>
        ''' Reads the Type 16 SubType 6 child, the same child GetOperating reads and the one that
        ''' sets HasOperating. Without that child it falls back to GetModeSet, so the root reports
        ''' its selected mode, or 0 if it has neither child.
        ''' </summary>
        Public Function GetCurrentMode(ByRef dvRoot As DeviceClass) As Integer

            For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                Dim dv2 As DeviceClass = Nothing
                dv2 = GetDeviceByRefLocal(d)
                If dv2 Is Nothing Then Continue For
                Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).Type
                    Case 16
                        Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).SubType
                            Case 6
                                Return CInt(dv2.HSdevValue)
                        End Select
                End Select

            Next
            Return GetModeSet(dvRoot)
        End Function
        ''' <summary>
        ''' Returns the value of the first Type 16 SubType 7 child, or 0 when absent. Unlike
        ''' GetCurrentMode, there is no fallback to the fan mode setting.
        ''' </summary>
        Public Function GetCurrentFan(ByRef dvRoot As DeviceClass) As Integer

            For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                Dim dv2 As DeviceClass = Nothing
                dv2 = GetDeviceByRefLocal(d)
                If dv2 Is Nothing Then Continue For
                Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).Type
                    Case 16
                        Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).SubType
                            Case 7
                                Return CInt(dv2.HSdevValue)
                        End Select
                End Select

            Next
            Return 0
        End Function
        ''' <summary>
        ''' Reads the same child as GetCurrentMode (Type 16 SubType 6), but returns 0 when it is
        ''' absent instead of falling back to the selected mode.
        ''' </summary>
        Public Function GetOperating(ByRef dvRoot As DeviceClass) As Integer

            For Each d As Integer In dvRoot.AssociatedDevices(Nothing)
                Dim dv2 As DeviceClass = Nothing
                dv2 = GetDeviceByRefLocal(d)
                If dv2 Is Nothing Then Continue For
                Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).Type
                    Case 16
                        Select Case HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv2.HSDeviceType).SubType
                            Case 6
                                Return CInt(dv2.HSdevValue)
                        End Select
                End Select

            Next
            Return 0
        End Function
#End Region

    End Class
End Namespace
