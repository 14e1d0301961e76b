' Gives the host application object its event, device, INI, network, COM port and FTP lookups,
' plus the energy-logging API. Most members are thin wrappers that fetch an object from a shared
' list and forward the call to a helper. Devices and energy records sit in dictionaries keyed by
' "K" plus the reference number. Any exception from a lookup is treated as "not found", so callers
' get sentinel values (-1, 0, "", Nothing or False) instead of errors. Most energy calls need a
' record already registered through Energy_SetEnergyDevice, and Energy_AddData registers one
' itself when it is missing.
#Region "Imports"

Imports System.IO
Imports Scheduler
Imports System.Web
Imports HomeSeerAPI
Imports System.Text.RegularExpressions
Imports System.Net.Sockets
Imports System.Net
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports System.Xml.XPath
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Reflection
Imports Microsoft.Win32
Imports System.Collections
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Scheduler.Classes
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Soap
Imports HSCF.Communication.Scs.Server
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports HomeSeerAPI.Enums
Imports HomeSeerAPI.EnergyAPIModule
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HSCF.Communication.ScsServices.Client
Imports System.Reflection.Emit
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Web.UI.MobileControls
Imports System.Text.RegularExpressions.Regex
Imports System.Threading.Thread
Imports HomeSeer.PluginSdk

#End Region

Namespace Scheduler
Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeer.PluginSdk.IHsController, HomeSeerAPI.IHSApplication

    Public Function Event_Info(ByVal evRef As Integer) As HomeSeerAPI.strEventData Implements HomeSeerAPI.IHSApplication.Event_Info
        ' Fetches the internal event data and converts it to the legacy strEventData shape
        ' expected by IHSApplication callers.
        Return HomeSeerUtil.PluginLegacyTypeUtil.ToLegacyType(SyvoNia.Global_Utils.Event_Info_Real(evRef))
    End Function

    Public Function Event_Info_All() As HomeSeerAPI.strEventData() Implements HomeSeerAPI.IHSApplication.Event_Info_All
        Dim info_list As New List(Of HomeSeerAPI.strEventData)
        ' A Nothing result from the helper is turned into an empty array, so callers can always
        ' iterate the result.
        Dim real_info_list = SyvoNia.Global_Utils.Event_Info_All_Real()
        If real_info_list Is Nothing Then Return info_list.ToArray
        For Each item In real_info_list
            info_list.Add(HomeSeerUtil.PluginLegacyTypeUtil.ToLegacyType(item))
        Next

        Return info_list.ToArray
    End Function

    Public Function Event_Info_Group(ByVal GroupID As Integer) As HomeSeerAPI.strEventData() Implements HomeSeerAPI.IHSApplication.Event_Info_Group
        Dim info_list As List(Of HomeSeerAPI.strEventData) = New List(Of HomeSeerAPI.strEventData)
        ' Each internal record is converted one by one to the legacy type. The order of the result
        ' matches the order of the helper's list.
        Dim real_info_list = SyvoNia.Global_Utils.Event_Info_Group_Real(GroupID)
        For Each item In real_info_list
            info_list.Add(HomeSeerUtil.PluginLegacyTypeUtil.ToLegacyType(item))
        Next
        Return info_list.ToArray
    End Function

    ''' <summary>
    ''' Returns Nothing on any failure, which for a DateTime means its default value (year 1), not a
    ''' null reference. Callers must test for that value to detect "no time trigger".
    ''' </summary>
    Public Function GetEventTriggerTime(ByVal evref As Integer) As DateTime Implements HomeSeerAPI.IHSApplication.GetEventTriggerTime, IHsController.GetEventTriggerTime
        Try
            Dim evo As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(evref)
            If evo Is Nothing Then Return Nothing
            ' Only the first time trigger is used when an event has several.
            Dim trigger As EvTrig_TIME = evo.Triggers.GetAllOf(TRIGGER_TYPE.trigTIME).FirstOrDefault
            ' The trigger time goes through a string round trip. The text produced by ToString
            ' must be parseable by CDate under the current culture, or the Catch below yields the
            ' default date.
            If trigger IsNot Nothing Then Return CDate(trigger.ev_time.ToString)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function GetEventVoiceCommand(ByVal evref As Integer) As String Implements HomeSeerAPI.IHSApplication.GetEventVoiceCommand, IHsController.GetEventVoiceCommand
        Dim evo As Classes.EventClass
        Try
            evo = Nothing
            ' The inner Try turns a failed lookup into "no event". The outer Try also covers
            ' reading VoiceCommand, so every failure path ends in an empty string.
            Try
                evo = Scheduler.Global_Vars2.EventManager.GetEvent(evref)
            Catch ex As Exception
                evo = Nothing
            End Try
            If evo Is Nothing Then
                Return ""
            End If
            Return evo.VoiceCommand
        Catch ex As Exception

        End Try

        Return ""
    End Function

    Public Function DeviceNoLog(ByVal dvRef As Integer) As Boolean Implements HomeSeerAPI.IHSApplication.DeviceNoLog
        ' References below 1 are treated as "not no-log" without touching the device list.
        If dvRef < 1 Then Return False
        Dim ndv As DeviceClass = Nothing
        Try
            ndv = Scheduler.Global_Lists.DeviceListSync("K" + dvRef.ToString)
        Catch ex As Exception

        End Try
        If ndv Is Nothing Then Return False
        ' Reads the NO_LOG bit from the device's miscellaneous flags.
        Return ndv.dvMISC_Check(dvMISC.NO_LOG)
    End Function

    Public Property DeviceInvalidValue(ByVal dvRef As Integer) As Boolean Implements HomeSeerAPI.IHSApplication.DeviceInvalidValue
        Get
            ' The getter defaults to True, meaning invalid, when the reference is out of range or
            ' the device can't be found. A missing device therefore looks the same as a device
            ' flagged invalid.
            If dvRef < 1 Then Return True
            Dim ndv As DeviceClass = Nothing
            Try
                ndv = Scheduler.Global_Lists.DeviceListSync("K" + dvRef.ToString)
            Catch ex As Exception

            End Try
            If ndv Is Nothing Then Return True
            Return ndv.InvalidValue
        End Get
        Set(ByVal value As Boolean)
            ' The setter silently does nothing for bad references or missing devices.
            If dvRef < 1 Then Exit Property
            Dim ndv As DeviceClass = Nothing
            Try
                ndv = Scheduler.Global_Lists.DeviceListSync("K" + dvRef.ToString)
            Catch ex As Exception

            End Try
            If ndv Is Nothing Then Exit Property
            Dim do_update As Boolean = False
            Try
                ' do_update is True only when the stored flag actually changes. SetDevInvalid
                ' always receives the new value, and the flag tells it whether a change happened.
                ' Example: the flag is False and value is True, so do_update becomes True; setting
                ' True again passes False.
                If ndv.InvalidValue <> value Then
                    do_update = True
                End If
            Catch ex As Exception

            End Try
            SyvoNia.Global_Utils.SetDevInvalid(ndv, value, do_update)
        End Set

    End Property

    Public Function Energy_SetEnergyDevice(ByVal dvRef As Integer, ByVal DeviceType As enumEnergyDevice) As Boolean Implements HomeSeerAPI.IHSApplication.Energy_SetEnergyDevice
        ' Rejects integers cast to enumEnergyDevice that don't match a defined member, before any
        ' list or database work.
        If Not [Enum].IsDefined(GetType(enumEnergyDevice), DeviceType) Then Return False
        Dim EM As SyvoNia.EnergyMod.Energy = Nothing
        Try
            EM = SyvoNia.Global_Lists.EnergyList("K" + dvRef.ToString)
        Catch ex As Exception

        End Try
        If EM Is Nothing Then
            ' A new energy record is created only for a device that exists. Its name and both
            ' locations are copied from the device at this moment and are not kept in step
            ' afterwards.
            Dim ddv As DeviceClass = Nothing
            Try
                ddv = Scheduler.Global_Lists.DeviceListSync("K" + dvRef.ToString)
            Catch ex As Exception

            End Try
            If ddv Is Nothing Then Return False
            EM = New SyvoNia.EnergyMod.Energy
            EM.dvRef = dvRef
            EM.DateAdded = DateAndTime.Now
            EM.EnergyType = DeviceType
            EM.Name = ddv.HSName
            EM.Location = ddv.HSLocation
            EM.Location2 = ddv.HSLocation2
            Try
                ' The record is added to the in-memory list first and then persisted. If either
                ' step throws, the method returns False.
                SyvoNia.Global_Lists.EnergyList.Add("K" + dvRef.ToString, EM)
                SyvoNia.Global_Vars2.HSDBEnergy.AddUpdateEnergy(EM)
            Catch ex As Exception
                ' Rollback removes the key only when it still maps to this exact object (reference
                ' identity). If Add failed because another record already held the key, that
                ' record is left in place.
                If SyvoNia.Global_Lists.EnergyList.ContainsKey("K" + dvRef.ToString) AndAlso SyvoNia.Global_Lists.EnergyList("K" + dvRef.ToString) Is EM Then SyvoNia.Global_Lists.EnergyList.Remove("K" + dvRef.ToString)
                Return False
            End Try
            Return True
        Else
            ' For an existing record, the type is changed on the cached object and True is
            ' returned. The database call used for new records is not made on this path.
            EM.EnergyType = DeviceType
            Return True
        End If
    End Function

    Public Function Energy_AddData(ByVal dvRef As Integer, ByVal Data As EnergyAPIModule.EnergyData) As Boolean Implements HomeSeerAPI.IHSApplication.Energy_AddData
        ' With energy logging disabled the data is dropped but True is returned, so callers treat
        ' it as accepted.
        If SyvoNia.Global_Vars.gEnableEnergy = False Then Return True
        If Data Is Nothing Then Return False
        Dim EM As SyvoNia.EnergyMod.Energy = Nothing
        Try
            If SyvoNia.Global_Lists.EnergyList.ContainsKey("K" + dvRef.ToString) Then
                EM = SyvoNia.Global_Lists.EnergyList("K" + dvRef.ToString)
            Else
                ' A device without an energy record is registered on the fly with enum value 1
                ' before the data is stored. If registration fails, the following indexer throws
                ' and the Catch sets EM to Nothing, which returns False.
                Dim eType As HomeSeerAPI.EnergyAPIModule.enumEnergyDevice = 1
                Me.Energy_SetEnergyDevice(dvRef, eType)
                EM = SyvoNia.Global_Lists.EnergyList("K" + dvRef.ToString)
            End If
        Catch ex As Exception
            EM = Nothing
        End Try
        If EM Is Nothing Then Return False
        Return EM.AddData(Data)
    End Function

    Public Function Energy_AddDataArray(ByVal dvRef As Integer, ByVal colData As HomeSeerAPI.EnergyAPIModule.EnergyData()) As Boolean Implements HomeSeerAPI.IHSApplication.Energy_AddDataArray
        ' Unlike Energy_AddData, the array form does not register missing records. An unregistered
        ' device returns False.
        If SyvoNia.Global_Vars.gEnableEnergy = False Then Return True
        If colData Is Nothing Then Return False
        Dim EM As SyvoNia.EnergyMod.Energy = Nothing
        Try
            EM = SyvoNia.Global_Lists.EnergyList("K" + dvRef.ToString)
        Catch ex As Exception
            EM = Nothing
        End Try
        If EM Is Nothing Then Return False
        Return EM.AddDataArray(colData)
    End Function

    Public Function Energy_RemoveData(ByVal dvRef As Integer, ByVal dteStart As DateTime) As Integer Implements HomeSeerAPI.IHSApplication.Energy_RemoveData, IHsController.Energy_RemoveData
        ' Returns 0 both when logging is disabled and when the device has no energy record. The
        ' caller can't tell these apart from "nothing removed".
        If SyvoNia.Global_Vars.gEnableEnergy = False Then Return 0
        Dim EM As SyvoNia.EnergyMod.Energy = Nothing
        Try
            EM = SyvoNia.Global_Lists.EnergyList("K" + dvRef.ToString)
        Catch ex As Exception
            EM = Nothing
        End Try
        If EM Is Nothing Then Return 0
        Return EM.RemoveData(dteStart)
    End Function

    Public Function Energy_GetData(ByVal dvRef As Integer, ByVal dteStart As DateTime, ByVal dteEnd As DateTime) As System.Collections.Generic.List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
        ' Returns Nothing, not an empty list, when logging is disabled or the device is
        ' unregistered.
        If SyvoNia.Global_Vars.gEnableEnergy = False Then Return Nothing
        Dim EM As SyvoNia.EnergyMod.Energy = Nothing
        Try
            EM = SyvoNia.Global_Lists.EnergyList("K" + dvRef.ToString)
        Catch ex As Exception
            EM = Nothing
        End Try
        If EM Is Nothing Then Return Nothing
        Return EM.GetData(dteStart, dteEnd)
    End Function

    Public Function Energy_GetArchiveData(ByVal dvRef As Integer, ByVal dteStart As DateTime, ByVal dteEnd As DateTime) As System.Collections.Generic.List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
        ' The archive query uses a temporary Energy object that is never added to EnergyList. It
        ' works even for unregistered devices and ignores the gEnableEnergy switch.
        Dim EM As SyvoNia.EnergyMod.Energy = New SyvoNia.EnergyMod.Energy()
        EM.dvRef = dvRef
        Return EM.GetArchiveData(dteStart, dteEnd, "")
    End Function

    Public Function Energy_GetArchiveDatas(ByVal dvRefs As String, ByVal dteStart As DateTime, ByVal dteEnd As DateTime) As System.Collections.Generic.List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
        Dim EM As SyvoNia.EnergyMod.Energy = New SyvoNia.EnergyMod.Energy()
        ' With dvRef set to -1, the set of devices to query comes from the dvRefs string handed to
        ' GetArchiveData instead of a single reference.
        EM.dvRef = -1
        Return EM.GetArchiveData(dteStart, dteEnd, dvRefs)
    End Function

    Public Function Energy_AddCalculator(ByVal dvRef As Integer, ByVal Name As String, ByVal Range As System.TimeSpan, ByVal StartBack As System.TimeSpan) As String Implements HomeSeerAPI.IHSApplication.Energy_AddCalculator, IHsController.Energy_AddCalculator
        Dim EM As SyvoNia.EnergyMod.Energy = Nothing
        Try
            EM = SyvoNia.Global_Lists.EnergyList("K" + dvRef.ToString)
        Catch ex As Exception
            EM = Nothing
        End Try
        ' Failures are reported as a readable message that includes the device name. Callers must
        ' inspect the returned text instead of a status flag.
        If EM Is Nothing Then Return "Error, there is no energy object associated with device " & DeviceName(dvRef)
        ' The last argument False selects a plain calculator. Energy_AddCalculatorEvenDay passes
        ' True for the even-day variant and is otherwise identical.
        Return EM.AddCalculator(Name, Range, StartBack, False)
    End Function

    Public Function Energy_AddCalculatorEvenDay(ByVal dvRef As Integer, ByVal Name As String, ByVal Range As System.TimeSpan, ByVal StartBack As System.TimeSpan) As String Implements HomeSeerAPI.IHSApplication.Energy_AddCalculatorEvenDay, IHsController.Energy_AddCalculatorEvenDay
        Dim EM As SyvoNia.EnergyMod.Energy = Nothing
        Try
            EM = SyvoNia.Global_Lists.EnergyList("K" + dvRef.ToString)
        Catch ex As Exception
            EM = Nothing
        End Try
        If EM Is Nothing Then Return "Error, there is no energy object associated with device " & DeviceName(dvRef)
        Return EM.AddCalculator(Name, Range, StartBack, True)
    End Function

    Public Function Energy_CalcCount(ByVal dvRef As Integer) As Integer Implements HomeSeerAPI.IHSApplication.Energy_CalcCount, IHsController.Energy_CalcCount
        Dim EM As SyvoNia.EnergyMod.Energy = Nothing
        Try
            EM = SyvoNia.Global_Lists.EnergyList("K" + dvRef.ToString)
        Catch ex As Exception
            EM = Nothing
        End Try
        ' -1 marks "no energy record", so a registered device with no calculators still returns 0.
        If EM Is Nothing Then Return -1
        Return EM.CalcCount
    End Function

    Public Function Energy_GetCalcByName(ByVal dvRef As Integer, ByVal Name As String) As EnergyAPIModule.EnergyCalcData
        Dim EM As SyvoNia.EnergyMod.Energy = Nothing
        Try
            EM = SyvoNia.Global_Lists.EnergyList("K" + dvRef.ToString)
        Catch ex As Exception
            EM = Nothing
        End Try
        If EM Is Nothing Then Return Nothing
        ' Either a missing record or an unknown calculator name returns Nothing. Only the
        ' calculator's ECD data is handed out, not the calculator object.
        Dim energyCalc = EM.GetCalc(Name)
        If energyCalc Is Nothing Then Return Nothing
        Return energyCalc.ECD
    End Function

    Public Function Energy_GetCalcByIndex(ByVal dvRef As Integer, ByVal Index As Integer) As EnergyAPIModule.EnergyCalcData
        Dim EM As SyvoNia.EnergyMod.Energy = Nothing
        Try
            EM = SyvoNia.Global_Lists.EnergyList("K" + dvRef.ToString)
        Catch ex As Exception
            EM = Nothing
        End Try
        If EM Is Nothing Then Return Nothing
        ' Index lookup follows the same Nothing rules as the name lookup. Range handling is left
        ' to GetCalc.
        Dim energyCalc = EM.GetCalc(Index)
        If energyCalc Is Nothing Then Return Nothing
        Return energyCalc.ECD
    End Function

    Public Function Energy_SaveGraphData(ByVal Data As EnergyAPIModule.EnergyGraphData) As Integer
        ' Graph definitions are stored and read straight through the energy database object, with
        ' no in-memory cache here.
        Return SyvoNia.Global_Vars2.HSDBEnergy.SaveGraphData(Data)
    End Function

    Public Function Energy_GetGraphData(ByVal ID As Integer) As EnergyAPIModule.EnergyGraphData
        Return SyvoNia.Global_Vars2.HSDBEnergy.GetGraphData(ID)
    End Function

    Public Function Energy_GetGraphDataIDs() As System.Collections.Generic.SortedList(Of Integer, String) Implements HomeSeerAPI.IHSApplication.Energy_GetGraphDataIDs, IHsController.Energy_GetGraphDataIDs
        ' Passes False to GetGraphIDs. The result maps graph IDs to their text.
        Return SyvoNia.Global_Vars2.HSDBEnergy.GetGraphIDs(False)
    End Function

    Public Function Energy_GetEnergyRefs(ByVal GetParentRefs As Boolean) As System.Collections.Generic.SortedList(Of Integer, String) Implements HomeSeerAPI.IHSApplication.Energy_GetEnergyRefs, IHsController.Energy_GetEnergyRefs
        Return SyvoNia.Global_Vars2.HSDBEnergy.GetEnergyRefs(GetParentRefs)
    End Function

    Public Function Energy_GetGraph(ByVal id As Integer, ByVal dvRefs As String, ByVal width As Integer, ByVal height As Integer, ByVal format As String) As System.Drawing.Image Implements HomeSeerAPI.IHSApplication.Energy_GetGraph, IHsController.Energy_GetGraph
        ' Rendering is delegated to the energy web page object, which receives the graph ID,
        ' device list string, size and image format unchanged.
        Return SyvoNia.Global_Vars.WebUIEnergyPage.GetGraph(id, dvRefs, width, height, format)
    End Function

    Public Function FTP(ByVal host As String, ByVal username As String, ByVal password As String, ByVal command As String, ByVal Path As String, ByVal local_file As String, ByVal remote_file As String) As String Implements HomeSeerAPI.IHSApplication.FTP

        Dim data As String = ""
        data = SyvoNia.Global_Utils.FTPFile(host, username, password, command, Path, local_file, remote_file)
        ' A Nothing result from FTPFile counts as success and clears the shared last-error text.
        If data Is Nothing Then
            SyvoNia.Global_Vars2.gFTPError = ""
            Return ""
        End If
        ' Any reply containing "error", in any letter case, is stored for FTPLastError and
        ' returned. Any other text is discarded and "" is returned, so an empty result means
        ' success.
        If InStr(data.ToLower, "error") > 0 Then
            SyvoNia.Global_Vars2.gFTPError = data
            Return data
        End If
        SyvoNia.Global_Vars2.gFTPError = ""
        Return ""
    End Function

    Public Function FTPLastError() As String Implements HomeSeerAPI.IHSApplication.FTPLastError
        ' gFTPError is shared by all callers, so this reports the outcome of the most recent FTP
        ' call by anyone.
        Return SyvoNia.Global_Vars2.gFTPError
    End Function

    Public Function GetAppPath() As String Implements HomeSeerAPI.IHSApplication.GetAppPath
        ' The executable path is passed through FixPath before it is returned.
        Return Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath)
    End Function

    Public Function GetComPortCount(ByVal port As Integer) As Integer Implements HomeSeerAPI.IHSApplication.GetComPortCount
        Return SyvoNia.Global_Vars2.gclsComPorts.GetComPortCount(port)
    End Function

    Public Function GetComPortData(ByVal port As Integer) As Object Implements HomeSeerAPI.IHSApplication.GetComPortData
        Return SyvoNia.Global_Vars2.gclsComPorts.GetComPortData(port)
    End Function

    Public Function GetDeviceByRef(ByVal ref As Integer) As Object Implements HomeSeerAPI.IHSApplication.GetDeviceByRef
        Try
            Dim dv As DeviceClass = Nothing
            ' Returns the DeviceClass typed as Object. Any lookup exception yields Nothing.
            dv = Scheduler.Global_Lists.DeviceListSync("K" + ref.ToString)
            Return dv
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetDeviceParentRefByRef(ByVal ref As Integer) As Integer Implements HomeSeerAPI.IHSApplication.GetDeviceParentRefByRef
        ' 0 is returned for an invalid reference, a missing device, a failed parent lookup or a
        ' device with no parent.
        If ref < 1 Then Return 0
        Dim pdv As DeviceClass = Nothing
        Dim tdv As DeviceClass = Nothing
        Try
            tdv = Scheduler.Global_Lists.DeviceListSync("K" + ref.ToString)
        Catch ex As Exception

        End Try
        If tdv Is Nothing Then Return 0
        Try
            pdv = tdv.HSGetParent
        Catch ex As Exception

        End Try
        If pdv Is Nothing Then Return 0
        Return pdv.HSRef

    End Function

    Public Function GetDeviceCode(ByVal Name As String) As String Implements HomeSeerAPI.IHSApplication.GetDeviceCode
        Dim dev As DeviceClass = Nothing
        Try
            ' The device is found by name and its address string (HSAddress) is returned, with ""
            ' when no device matches.
            dev = SyvoNia.Global_Utils.GetDeviceRefUsingName(Name)
            If dev Is Nothing Then Return ""
            Return dev.HSAddress
        Catch ex As Exception

        End Try
        Return ""
    End Function

    Public Function GetDeviceEnumerator() As Object Implements HomeSeerAPI.IHSApplication.GetDeviceEnumerator
        ' Both enumerator methods go through DV_Request. This one asks for the ENUMA form with an
        ' empty user, and the user variant passes the given user with ENUMU.
        Return Scheduler.Global_Utils.DV_Request(Scheduler.Classes.DeviceList_Request.DV_REQ_ENUMA, "")
    End Function

    Public Function GetDeviceEnumeratorUser(ByVal user As String) As Object Implements HomeSeerAPI.IHSApplication.GetDeviceEnumeratorUser
        Return Scheduler.Global_Utils.DV_Request(Scheduler.Classes.DeviceList_Request.DV_REQ_ENUMU, user)
    End Function

    Public Function GetNextVirtualCode() As String Implements HomeSeerAPI.IHSApplication.GetNextVirtualCode

        Dim vcode_add As String
        Dim x As Integer, r As Integer, c As Integer
        ' Scanning starts at character 81, so the Q to Z range is tried first.
        x = 81
        vcode_add = ""
        Dim xtried As Boolean = False
        Try
TryAgain:
            For r = x To 90 '"Q" to "Z"
                For c = 1 To 999
                    ' Codes are a letter followed by an unpadded number from 1 to 999. Example: if
                    ' Q1 and Q2 are taken, the result is "Q3".
                    vcode_add = Chr(r) & c.ToString
                    ' A code is treated as free when DeviceExistsCode returns a value below 1.
                    If DeviceExistsCode(vcode_add) < 1 Then
                        Return vcode_add
                    End If
                Next
            Next
            ' The second pass restarts at 65, so it covers A to Z, re-checking Q to Z as well. The
            ' xtried flag limits the search to these two passes.
            If xtried = True Then Exit Try
            xtried = True
            x = 65
            GoTo TryAgain
        Catch ex As Exception
            Return "ERROR"
        End Try

        ' "EMPTY" is returned only when both passes found no free code. "ERROR" is returned
        ' instead when an exception occurred.
        Return "EMPTY"

    End Function

    Public Function GetDeviceRef(ByVal sAddress As String) As Integer Implements HomeSeerAPI.IHSApplication.GetDeviceRef
        Dim device As DeviceClass = Nothing
        Try
            ' The device is found by its address. -1 means no match or an exception.
            device = SyvoNia.Global_Utils.GetDeviceByAddress(sAddress)
            If device Is Nothing Then Return -1
            Return device.HSRef
        Catch ex As Exception

        End Try
        Return -1
    End Function

    Public Function GetDeviceRefByName(ByVal device_name As String) As Integer Implements HomeSeerAPI.IHSApplication.GetDeviceRefByName
        Dim dev As DeviceClass = Nothing
        Try
            ' Same name lookup as GetDeviceCode, but the reference number is returned, with -1 as
            ' the not-found value.
            dev = SyvoNia.Global_Utils.GetDeviceRefUsingName(device_name)
            If dev Is Nothing Then Return -1
            Return dev.HSRef
        Catch ex As Exception

        End Try
        Return -1
    End Function

    Public Function GetEventRefByName(ByVal event_name As String) As Integer Implements HomeSeerAPI.IHSApplication.GetEventRefByName, IHsController.GetEventRefByName
        Dim evo As Classes.EventClass = Nothing
        Dim evref As Integer = -1
        Try
            ' A match found by name alone returns its reference. A miss, or an exception (logged
            ' to the monitor), gives -1.
            evo = Scheduler.Global_Vars2.EventManager.GetEvent(event_name)
            If evo Is Nothing Then
                evo = Scheduler.Global_Vars2.EventManager.GetEvent(event_name)
                If evo Is Nothing Then Return -1
                Return evo.evRef
            Else
                Return evo.evRef
            End If
        Catch ex As Exception
            SyvoNia.Global_Utils.WriteMon("Error", "GetEventRefByName error " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        Return -1
    End Function

    Public Function GetEventRefByNameAndGroup(ByVal event_name As String, ByVal event_group As String) As Integer Implements IHSApplication.GetEventRefByNameAndGroup, IHsController.GetEventRefByNameAndGroup
        Dim evo As Classes.EventClass = Nothing
        Dim evref As Integer = -1
        ' A Nothing name returns -1 at once. A Nothing group is treated as an empty group, so the
        ' Trim call below can't fail.
        If event_name Is Nothing Then
            Return -1
        End If
        If event_group Is Nothing Then
            event_group = ""
        End If
        Try
            ' The group-specific lookup is tried first. Example: ("Porch", "Outside") returns -1
            ' if "Porch" is not in "Outside", even when a "Porch" exists elsewhere.
            evo = Scheduler.Global_Vars2.EventManager.GetEvent(event_name, event_group)
            If evo Is Nothing Then
                ' default to look for the event in the main group, but only if the specified group is empty
                If String.IsNullOrEmpty(event_group.Trim()) Then
                    evo = Scheduler.Global_Vars2.EventManager.GetEvent(event_name)
                    If evo Is Nothing Then Return -1
                    Return evo.evRef
                Else
                    Return -1
                End If
            Else
                Return evo.evRef
            End If
        Catch ex As Exception
            ' The logged text uses the same prefix as GetEventRefByName, so monitor entries don't
            ' show which of the two methods failed.
            SyvoNia.Global_Utils.WriteMon("Error", "GetEventRefByName error " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        Return -1
    End Function

    Public Function GetINISectionEx(ByVal section As String, ByVal FileName As String) As String()

        Dim iSection As String() = {}
        ' FileName is resolved inside the Config folder. A Nothing result means the name pointed
        ' outside it, and an empty array is returned.
        Dim devicesFileName As String = ConfigFilePath(FileName)
        If devicesFileName Is Nothing Then Return iSection
        Dim i As New SyvoNia.CiniFile
        i.INIFile = devicesFileName
        iSection = i.GetSection(section)
        Return iSection

    End Function

    Public Function GetINISection(ByVal section As String, ByVal FileName As String) As String _
        Implements HomeSeerAPI.IHSApplication.GetINISection
        Dim devicesFileName As String
        Dim iSection As String()
        ' Uses the same Config-folder check as GetINISectionEx, but returns "" instead of an empty
        ' array on rejection.
        devicesFileName = ConfigFilePath(FileName)
        If devicesFileName Is Nothing Then Return ""
        iSection = {}
        Dim i As New SyvoNia.CiniFile
        i.INIFile = devicesFileName
        iSection = i.GetSection(section)

        If iSection Is Nothing Then Return ""
        If iSection.Length < 1 Then Return ""
        ' Section lines are joined with NUL characters into one string. Example: {"a=1","b=2"}
        ' becomes "a=1", NUL, "b=2". Callers split on Chr(0) to get the lines back.
        Return Strings.Join(iSection, Chr(0))

    End Function

    Private Function ConfigFilePath(ByVal FileName As String) As String
        ' The base path ends with a backslash, so the prefix test below also rejects sibling
        ' folders such as "Config2".
        Dim baseDir As String = Scheduler.Global_Vars2.gExePath & "\Config\"
        Dim combined As String = baseDir & FileName
        Try
            ' Both paths are normalized with GetFullPath before comparing, so ".." segments are
            ' resolved. Example: "..\x.ini" resolves outside Config and yields Nothing. Invalid
            ' path text throws and also yields Nothing.
            Dim fullBase As String = System.IO.Path.GetFullPath(baseDir)
            Dim fullName As String = System.IO.Path.GetFullPath(combined)
            If Not fullName.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
        ' The combined path is returned without normalization. Only the containment test uses the
        ' full paths.
        Return combined
    End Function

    Public Function GetINISetting(ByVal section As String, ByVal key As String, ByVal default_val As String, Optional ByVal FileName As String = "") As String _
        Implements HomeSeerAPI.IHSApplication.GetINISetting, IHsController.GetINISetting
        ' The empty first argument and the optional FileName are passed straight to
        ' GetSettingWithFile. An empty FileName means no file was named.
        Return SyvoNia.Global_Utils.GetSettingWithFile("", section, key, default_val, FileName)
    End Function

    Public Function GetInstanceList() As String Implements HomeSeerAPI.IHSApplication.GetInstanceList
        ' Delegates to the shared speech object, which owns the instance list.
        Return SyvoNia.Global_Vars2.gSpeech.GetInstanceList
    End Function

    Public Function GetIPAddress() As String Implements HomeSeerAPI.IHSApplication.GetIPAddress
        Dim IP As String

        ' When the server is bound to all interfaces, the host's own DNS entry is resolved. An
        ' IPv4 address is chosen from it through GetIPv4_6.
        If SyvoNia.Global_Vars2.gBindIP.Equals(System.Net.IPAddress.Any) Then
            Dim IPE As System.Net.IPHostEntry

            Try
                IPE = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName)
            Catch ex As Exception
                ' A failed DNS lookup returns "" instead of raising an error.
                Return ""
            End Try
            IP = (SyvoNia.Global_Utils.GetIPv4_6(IPE, System.Net.Sockets.AddressFamily.InterNetwork).ToString)
        Else
            ' When bound to a specific interface, that address is reported as-is.
            IP = (SyvoNia.Global_Vars2.gBindIP.ToString)
        End If
        Return IP

    End Function

End Class
End Namespace
