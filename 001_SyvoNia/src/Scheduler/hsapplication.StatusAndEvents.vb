' Adapts the modern controller interface, plus a few legacy application calls, onto this class's
' existing device, energy, event, logging and speech routines. Device methods fetch a DeviceClass
' from DeviceListSync under the key "K" followed by the reference (ref 57 becomes "K57"). They
' then read or change its value/status pairs (VSPairs) or graphic pairs (VGPairs), and each change
' is saved with Database_Utils.DoDBConfigItem. Read methods turn any exception into Nothing or 0,
' while write methods return early on a reference below 1 or a device that cannot be found. Energy
' and event wrappers convert between SDK and legacy types with ToLegacyType/ToModernType and hand
' off to same-named legacy overloads or to gHSPI.
Imports System.Drawing
Imports Scheduler
Imports System.Web
Imports Microsoft.Win32
Imports Scheduler.Classes
Imports Scheduler.clsTimerTrigger
Imports Scheduler.Util.Devices
Imports System.Runtime.ExceptionServices
Imports System.Security
Imports HomeSeerAPI
Imports HomeSeerUtil
Imports HomeSeerUtil.Devices.Util
Imports SyvoNia
Imports SyvoNia.AlvoTra

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Scheduler
Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeer.PluginSdk.IHsController
    Implements IHSApplication

    ''' <summary>
    ''' Removes the interface's devices through DeleteIODevices with an empty second argument. True
    ''' only means no exception was raised, not that any device existed; a failure is written to the
    ''' monitor log and returns False.
    ''' </summary>
    Public Function DeleteDevicesByInterface(interfaceName As String) As Boolean _
    Implements HomeSeerAPI.IHSApplication.DeleteDevicesByInterface
        Try
            Call DeleteIODevices(interfaceName, "")
            Return True
        Catch ex As Exception
            WriteMon("Error", $"Error while deleting devices for interface {interfaceName} : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
    End Function

#Region "Modern Devices"

    ''' <summary>
    ''' The null-conditional chain turns a missing device, a missing pair list or no pair for the
    ''' value into Nothing. A failing lookup is also caught and returns Nothing.
    ''' </summary>
    Public Function GetStatusControlForValue(devRef As Integer, value As Double) As HomeSeer.PluginSdk.Devices.Controls.StatusControl Implements HomeSeer.PluginSdk.IHsController.GetStatusControlForValue
        Try
            Dim dv As DeviceClass = DeviceListSync.Item("K" & devRef.ToString)
            Return dv?.VSPairs?.GetPairByValue(value)?.ToStatusControl()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves the label to a legacy control with CAPIGetSingleControl, then maps that control
    ''' back to a value/status pair by numeric value.
    ''' </summary>
    Public Function GetStatusControlForLabel(devRef As Integer, label As String) As HomeSeer.PluginSdk.Devices.Controls.StatusControl Implements HomeSeer.PluginSdk.IHsController.GetStatusControlForLabel
        Try
            Dim CC = CAPIGetSingleControl(devRef, True, label, False, False)
            Dim dv As DeviceClass = DeviceListSync.Item("K" & devRef.ToString)
            ' A control without a range is matched on its exact ControlValue.
            If CC.Range Is Nothing Then
                Return dv?.VSPairs?.GetPairByValue(CC.ControlValue)?.ToStatusControl()
            End If

            ' For a ranged control, the pair is looked up by the range's start. A label on a range
            ' from 1 to 99 is therefore matched through value 1.
            Return dv?.VSPairs?.GetPairByValue(CC.Range.RangeStart)?.ToStatusControl()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the device's controls into a fresh StatusControlCollection so the collection's range
    ''' filter can be used. Any failure in the lookup, copy or filtering is reported as Nothing.
    ''' </summary>
    Public Function GetStatusControlsForRange(devRef As Integer, min As Double, max As Double) As List(Of HomeSeer.PluginSdk.Devices.Controls.StatusControl) Implements HomeSeer.PluginSdk.IHsController.GetStatusControlsForRange
        Try
            Dim dv As DeviceClass = DeviceListSync.Item("K" & devRef.ToString)
            Dim coll As HomeSeer.PluginSdk.Devices.Controls.StatusControlCollection = New HomeSeer.PluginSdk.Devices.Controls.StatusControlCollection()
            coll.AddRange(dv?.GetStatusControlCollection())
            Return coll.GetControlsForRange(min, max)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetStatusControlCountByRef(devRef As Integer) As Integer Implements HomeSeer.PluginSdk.IHsController.GetStatusControlCountByRef
        Try
            ' Count is Nothing when the device or its list is missing. Converting a Nothing
            ' Integer? to Integer on return raises an exception, which the Catch turns into 0.
            Dim ctrlCount As Integer? = GetStatusControlsByRef(devRef)?.Count
            Return ctrlCount
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the list produced by the device itself, or Nothing when the key is not found or the
    ''' lookup throws.
    ''' </summary>
    Public Function GetStatusControlsByRef(devRef As Integer) As List(Of HomeSeer.PluginSdk.Devices.Controls.StatusControl) Implements HomeSeer.PluginSdk.IHsController.GetStatusControlsByRef
        Try
            Dim dv As DeviceClass = DeviceListSync.Item("K" & devRef.ToString)
            Return dv?.GetStatusControlCollection()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as GetStatusControlsByRef, but wraps the result in a StatusControlCollection for
    ''' callers that need the collection type.
    ''' </summary>
    Public Function GetStatusControlCollectionByRef(devRef As Integer) As HomeSeer.PluginSdk.Devices.Controls.StatusControlCollection Implements HomeSeer.PluginSdk.IHsController.GetStatusControlCollectionByRef
        Try
            Dim dv As DeviceClass = DeviceListSync.Item("K" & devRef.ToString)
            Dim coll As HomeSeer.PluginSdk.Devices.Controls.StatusControlCollection = New HomeSeer.PluginSdk.Devices.Controls.StatusControlCollection()
            coll.AddRange(dv?.GetStatusControlCollection())
            Return coll
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' References below 1 and devices that cannot be found are ignored silently, so the caller gets
    ''' no sign that nothing was added.
    ''' </summary>
    Public Sub AddStatusControlToFeature(devRef As Integer, statusControl As HomeSeer.PluginSdk.Devices.Controls.StatusControl) Implements HomeSeer.PluginSdk.IHsController.AddStatusControlToFeature
        If devRef < 1 Then Exit Sub
        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSync.Item("K" & devRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Exit Sub
        ' This check sits outside the Try, so the exception reaches the caller. Only devices whose
        ' relationship is Child accept controls.
        If dv.HSRelationship <> Enums.eRelationship.Child Then Throw New Exception("You can only add controls to features")

        ' The control is stored in legacy pair form. The whole device record is then saved, so the
        ' change lasts beyond the in-memory list.
        dv.VSPairs.SetValue(statusControl.ToLegacyVsPair())
        Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Save, dv, dv.HSRef)
    End Sub

    ''' <summary>
    ''' Returns False for a bad reference or unknown device; otherwise returns what ClearValue
    ''' reports.
    ''' </summary>
    Public Function DeleteStatusControlByValue(devRef As Integer, value As Double) As Boolean Implements HomeSeer.PluginSdk.IHsController.DeleteStatusControlByValue
        If devRef < 1 Then Return False
        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSync.Item("K" & devRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Return False
        Dim removed As Boolean = dv.VSPairs.ClearValue(value)
        ' The device is saved even when ClearValue removed nothing.
        Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Save, dv, dv.HSRef)
        Return removed
    End Function

    ''' <summary>
    ''' Empties every value/status pair of the device and saves the emptied list; an invalid
    ''' reference or unknown device is a silent no-op.
    ''' </summary>
    Public Sub ClearStatusControlsByRef(devRef As Integer) Implements HomeSeer.PluginSdk.IHsController.ClearStatusControlsByRef
        If devRef < 1 Then Exit Sub
        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSync.Item("K" & devRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Exit Sub
        dv.VSPairs.ClearAll()
        Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Save, dv, dv.HSRef)
    End Sub

    ''' <summary>
    ''' Graphic counterpart of GetStatusControlForValue: it works on VGPairs, and every failure
    ''' yields Nothing.
    ''' </summary>
    Public Function GetStatusGraphicForValue(devRef As Integer, value As Double) As HomeSeer.PluginSdk.Devices.StatusGraphic Implements HomeSeer.PluginSdk.IHsController.GetStatusGraphicForValue
        Try
            Dim dv As DeviceClass = DeviceListSync.Item("K" & devRef.ToString)
            Return dv?.VGPairs?.GetPairByValue(value)?.ToStatusGraphic()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copies the device's graphics into a new StatusGraphicCollection and filters them to those
    ''' within min and max. Any failure returns Nothing.
    ''' </summary>
    Public Function GetStatusGraphicsForRange(devRef As Integer, min As Double, max As Double) As List(Of HomeSeer.PluginSdk.Devices.StatusGraphic) Implements HomeSeer.PluginSdk.IHsController.GetStatusGraphicsForRange
        Try
            Dim dv As DeviceClass = DeviceListSync.Item("K" & devRef.ToString)
            Dim coll As HomeSeer.PluginSdk.Devices.StatusGraphicCollection = New HomeSeer.PluginSdk.Devices.StatusGraphicCollection()

            coll.AddRange(dv?.GetStatusGraphicCollection())

            Return coll.GetGraphicsForRange(min, max)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' As with the control count, a missing device leaves cnt as Nothing, its conversion on return
    ''' ends in the Catch, and the result is 0.
    ''' </summary>
    Public Function GetStatusGraphicCountByRef(devRef As Integer) As Integer Implements HomeSeer.PluginSdk.IHsController.GetStatusGraphicCountByRef
        Try
            Dim cnt As Integer? = GetStatusGraphicsByRef(devRef)?.Count
            Return cnt
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the device's graphic list directly, or Nothing when the lookup fails.
    ''' </summary>
    Public Function GetStatusGraphicsByRef(devRef As Integer) As List(Of HomeSeer.PluginSdk.Devices.StatusGraphic) Implements HomeSeer.PluginSdk.IHsController.GetStatusGraphicsByRef
        Try
            Dim dv As DeviceClass = DeviceListSync.Item("K" & devRef.ToString)
            Return dv?.GetStatusGraphicCollection()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same guards as AddStatusControlToFeature: references below 1 or unknown devices return
    ''' silently, and non-Child devices raise an exception to the caller.
    ''' </summary>
    Public Sub AddStatusGraphicToFeature(devRef As Integer, statusGraphic As HomeSeer.PluginSdk.Devices.StatusGraphic) Implements HomeSeer.PluginSdk.IHsController.AddStatusGraphicToFeature
        If devRef < 1 Then Exit Sub
        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSync.Item("K" & devRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Exit Sub
        If dv.HSRelationship <> Enums.eRelationship.Child Then Throw New Exception("You can only add controls to features")

        ' Version is set to 4 before the graphic is stored, so the saved record carries that
        ' value; the status-control counterpart does not touch Version.
        dv.Version = 4
        dv.VGPairs.SetValue(statusGraphic.ToLegacyVgPair())
        Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Save, dv, dv.HSRef)
    End Sub

    ''' <summary>
    ''' Removes the graphic pair at the given value and saves the device whether or not anything was
    ''' removed. The return value is ClearValue's own result.
    ''' </summary>
    Public Function DeleteStatusGraphicByValue(devRef As Integer, value As Double) As Boolean Implements HomeSeer.PluginSdk.IHsController.DeleteStatusGraphicByValue
        If devRef < 1 Then Return False
        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSync.Item("K" & devRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Return False
        Dim removed As Boolean = dv.VGPairs.ClearValue(value)
        Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Save, dv, dv.HSRef)
        Return removed
    End Function

    ''' <summary>
    ''' Empties every graphic pair and saves; invalid references and unknown devices are a silent
    ''' no-op.
    ''' </summary>
    Public Sub ClearStatusGraphicsByRef(devRef As Integer) Implements HomeSeer.PluginSdk.IHsController.ClearStatusGraphicsByRef
        If devRef < 1 Then Exit Sub
        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSync.Item("K" & devRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Exit Sub
        dv.VGPairs.ClearAll()
        Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Save, dv, dv.HSRef)
    End Sub

#End Region

#Region "Modern Energy"
    ''' <summary>
    ''' The converted argument is a legacy EnergyData, so this call resolves to the legacy overload
    ''' of the same name rather than recursing.
    ''' </summary>
    Function Energy_AddData(dvRef As Integer,
                            Data As HomeSeer.PluginSdk.Energy.EnergyData) As Boolean Implements HomeSeer.PluginSdk.IHsController.Energy_AddData
        Return Energy_AddData(dvRef, Data.ToLegacyType())
    End Function
    ''' <summary>
    ''' Converts each modern record to its legacy form in the original order. It then passes the
    ''' records as an array to the legacy array overload.
    ''' </summary>
    Public Function Energy_AddDataArray(dvRef As Integer, colData() As HomeSeer.PluginSdk.Energy.EnergyData) As Boolean _
        Implements HomeSeer.PluginSdk.IHsController.Energy_AddDataArray
        Dim List As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData) = New List(Of EnergyAPIModule.EnergyData)()
        For Each ed As HomeSeer.PluginSdk.Energy.EnergyData In colData
            List.Add(ed.ToLegacyType())
        Next
        Return Energy_AddDataArray(dvRef, List.ToArray())
    End Function
    Public Function Energy_SetEnergyDevice(dvRef As Integer,
                                           DeviceType As HomeSeer.PluginSdk.Constants.enumEnergyDevice) As Boolean _
        Implements HomeSeer.PluginSdk.IHsController.Energy_SetEnergyDevice
        Return Energy_SetEnergyDevice(dvRef, DeviceType.ToLegacyType())
    End Function
    ''' <summary>
    ''' Explicitly named so it does not clash with the legacy Energy_GetArchiveData. The legacy
    ''' results are converted one by one, in the same order, into modern records.
    ''' </summary>
    Function IHsController_Energy_GetArchiveData(dvRef As Integer, dteStart As Date,
                                                 dteEnd As Date) As List(Of HomeSeer.PluginSdk.Energy.EnergyData) _
        Implements HomeSeer.PluginSdk.IHsController.Energy_GetArchiveData
        Dim Result As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData) = Energy_GetArchiveData(dvRef, dteStart, dteEnd)
        Dim Lst As List(Of HomeSeer.PluginSdk.Energy.EnergyData) = New List(Of HomeSeer.PluginSdk.Energy.EnergyData)()
        For Each sEnergData As EnergyAPIModule.EnergyData In Result
            Lst.Add(sEnergData.ToModernType)
        Next
        Return Lst
    End Function
    ''' <summary>
    ''' The dvRefs string is passed through unchanged, so its format is whatever the legacy
    ''' Energy_GetArchiveDatas accepts.
    ''' </summary>
    Function IHsController_Energy_GetArchiveDatas(dvRefs As String, dteStart As DateTime, dteEnd As DateTime) As List(Of HomeSeer.PluginSdk.Energy.EnergyData) _
    Implements HomeSeer.PluginSdk.IHsController.Energy_GetArchiveDatas
        Dim Result As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData) = Energy_GetArchiveDatas(dvRefs, dteStart, dteEnd)
        Dim Lst As List(Of HomeSeer.PluginSdk.Energy.EnergyData) = New List(Of HomeSeer.PluginSdk.Energy.EnergyData)()
        For Each sEnergData As EnergyAPIModule.EnergyData In Result
            Lst.Add(sEnergData.ToModernType)
        Next
        Return Lst
    End Function
    ''' <summary>
    ''' The legacy calculation is converted directly with ToModernType, with no null check between
    ''' the two calls.
    ''' </summary>
    Function IHsController_Energy_GetCalcByName(dvRef As Integer, Name As String) As HomeSeer.PluginSdk.Energy.EnergyCalcData _
    Implements HomeSeer.PluginSdk.IHsController.Energy_GetCalcByName
        Return Energy_GetCalcByName(dvRef, Name).ToModernType()
    End Function

    ''' <summary>
    ''' Same pattern as the lookup by name, but the calculation is selected by index.
    ''' </summary>
    Function IHsController_Energy_GetCalcByIndex(dvRef As Integer, Index As Integer) As HomeSeer.PluginSdk.Energy.EnergyCalcData _
    Implements HomeSeer.PluginSdk.IHsController.Energy_GetCalcByIndex
        Return Energy_GetCalcByIndex(dvRef, Index).ToModernType()
    End Function
    ''' <summary>
    ''' Fetches the legacy graph data by ID and converts it to the modern type.
    ''' </summary>
    Function IHsController_Energy_GetGraphData(ID As Integer) As HomeSeer.PluginSdk.Energy.EnergyGraphData _
    Implements HomeSeer.PluginSdk.IHsController.Energy_GetGraphData
        Return Energy_GetGraphData(ID).ToModernType()
    End Function

    ''' <summary>
    ''' Converts to the legacy graph type and returns the integer the legacy save produces.
    ''' </summary>
    Public Function Energy_SaveGraphData(Data As HomeSeer.PluginSdk.Energy.EnergyGraphData) As Integer _
        Implements HomeSeer.PluginSdk.IHsController.Energy_SaveGraphData
        Return Energy_SaveGraphData(Data.ToLegacyType)
    End Function

    ''' <summary>
    ''' Converts the legacy energy records for the date span into modern records, keeping their
    ''' order.
    ''' </summary>
    Function IHsController_Energy_GetData(dvRef As Integer, DteStart As Date, DteEnd As Date) _
        As List(Of HomeSeer.PluginSdk.Energy.EnergyData) _
        Implements HomeSeer.PluginSdk.IHsController.Energy_GetData
        Dim Result As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData) = Energy_GetData(dvRef, DteStart, DteEnd)
        Dim Lst As List(Of HomeSeer.PluginSdk.Energy.EnergyData) = New List(Of HomeSeer.PluginSdk.Energy.EnergyData)()
        For Each sEnergData As EnergyAPIModule.EnergyData In Result
            Lst.Add(sEnergData.ToModernType)
        Next
        Return Lst
    End Function
#End Region

#Region "Event Wrappers"
    ''' <summary>
    ''' Create Event and set Group.
    ''' </summary>
    ''' <param name="name">Name of Event, to be used in interface</param>
    ''' <param name="group">Group name</param>
    ''' <returns>Event Ref.</returns>
    Public Function CreateEventWithNameInGroup(name As String, [group] As String) As Integer _
        Implements HomeSeerAPI.IHSApplication.CreateEventWithNameInGroup
        ' Creates the event through NewEventEx with an empty third argument, and returns the
        ' reference NewEventEx produces.
        Return NewEventEx(name, [group], "")
    End Function

    Function GetEventGroupById(GroupRef As Integer) As HomeSeer.PluginSdk.Events.EventGroupData _
        Implements HomeSeer.PluginSdk.IHsController.GetEventGroupById
        ' Each of these event readers simply returns the result of the matching *_Real routine.
        Return Event_Group_Info_Real(GroupRef)
    End Function

    Function GetAllEventGroups() As List(Of HomeSeer.PluginSdk.Events.EventGroupData) _
        Implements HomeSeer.PluginSdk.IHsController.GetAllEventGroups
        Return Event_Group_Info_All_Real()
    End Function

    Function GetEventByRef(eventRef As Integer) As HomeSeer.PluginSdk.Events.EventData _
        Implements HomeSeer.PluginSdk.IHsController.GetEventByRef
        Return Event_Info_Real(eventRef)
    End Function

    Function GetAllEvents() As List(Of HomeSeer.PluginSdk.Events.EventData) _
        Implements HomeSeer.PluginSdk.IHsController.GetAllEvents
        Return Event_Info_All_Real()
    End Function

    Function GetEventsByGroup(GroupId As Integer) As List(Of HomeSeer.PluginSdk.Events.EventData) _
        Implements HomeSeer.PluginSdk.IHsController.GetEventsByGroup
        Return Event_Info_Group_Real(GroupId)
    End Function

    Function AddDeviceActionToEvent(evRef As Integer, CC As HomeSeer.PluginSdk.Devices.Controls.ControlEvent) As String _
        Implements HomeSeer.PluginSdk.IHsController.AddDeviceActionToEvent
        ' Converts the modern control event into a legacy CAPI control. It then returns the string
        ' from the legacy AddDeviceActionToEvent overload.
        Return AddDeviceActionToEvent(evRef, CC.ToCapiControl())
    End Function

    ''' <summary>
    ''' Asks gHSPI for the plugin's action records and converts each one, returning them as a List.
    ''' </summary>
    Public Function GetActionsByInterface(pluginId As String) As List(Of HomeSeer.PluginSdk.Events.TrigActInfo) _
        Implements HomeSeer.PluginSdk.IHsController.GetActionsByInterface
        Dim lst = New List(Of HomeSeer.PluginSdk.Events.TrigActInfo)()
        Dim infos As IPlugInAPI.strTrigActInfo() = gHSPI.GetActions(pluginId)
        For Each t As IPlugInAPI.strTrigActInfo In infos
            lst.Add(t.ToModernType())
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Converts the action info to the legacy type and returns gHSPI's string result unchanged.
    ''' </summary>
    Public Function UpdatePlugAction(plugName As String, evRef As Integer,
                                     actInfo As HomeSeer.PluginSdk.Events.TrigActInfo) As String _
        Implements HomeSeer.PluginSdk.IHsController.UpdatePlugAction
        Return gHSPI.UpdatePlugAction(plugName, evRef, actInfo.ToLegacyType())
    End Function

    ''' <summary>
    ''' Trigger counterpart of UpdatePlugAction; the modern info is converted to legacy before gHSPI
    ''' stores it.
    ''' </summary>
    Public Function UpdatePlugTrigger(PlugName As String, evRef As Integer,
                                      actInfo As HomeSeer.PluginSdk.Events.TrigActInfo) As String _
        Implements HomeSeer.PluginSdk.IHsController.UpdatePlugTrigger
        Return gHSPI.UpdatePlugTrigger(PlugName, evRef, actInfo.ToLegacyType())
    End Function

    ''' <summary>
    ''' Same conversion as GetActionsByInterface, but the result is returned as an array.
    ''' </summary>
    Public Function GetTriggersByInterface(PIName As String) As HomeSeer.PluginSdk.Events.TrigActInfo() _
        Implements HomeSeer.PluginSdk.IHsController.GetTriggersByInterface
        Dim lst = New List(Of HomeSeer.PluginSdk.Events.TrigActInfo)()
        Dim infos As IPlugInAPI.strTrigActInfo() = gHSPI.GetTriggers(PIName)
        For Each t As IPlugInAPI.strTrigActInfo In infos
            lst.Add(t.ToModernType)
        Next
        Return lst.ToArray
    End Function

    Public Sub TriggerFire(Plug_Name As String, TrigInfo As HomeSeer.PluginSdk.Events.TrigActInfo) _
        Implements HomeSeer.PluginSdk.IHsController.TriggerFire
        ' Converts the trigger info to the legacy type before gHSPI fires it for the named plugin.
        gHSPI.TriggerFire(Plug_Name, TrigInfo.ToLegacyType)
    End Sub

    Public Function TriggerMatches(pluginName As String, trigId As Integer,
                                   subTrigId As Integer) As HomeSeer.PluginSdk.Events.TrigActInfo() _
        Implements HomeSeer.PluginSdk.IHsController.TriggerMatches
        Dim tai As IPlugInAPI.strTrigActInfo() = gHSPI.TriggerMatches(pluginName, trigId, subTrigId)
        Dim lst = New List(Of HomeSeer.PluginSdk.Events.TrigActInfo)()
        ' A Nothing or empty result from gHSPI becomes an empty array, so callers never receive
        ' Nothing here.
        If tai Is Nothing OrElse tai.Count = 0 Then Return lst.ToArray()
        For Each a As IPlugInAPI.strTrigActInfo In tai
            lst.Add(a.ToModernType)
        Next
        Return lst.ToArray()
    End Function

    Public Function GetTriggersByType(pluginName As String, trigId As Integer) _
        As HomeSeer.PluginSdk.Events.TrigActInfo() Implements HomeSeer.PluginSdk.IHsController.GetTriggersByType
        ' Reuses TriggerMatches with a fixed sub-trigger id of -1 instead of one supplied by the
        ' caller. A Nothing or empty result gives an empty array.
        Dim tai As IPlugInAPI.strTrigActInfo() = gHSPI.TriggerMatches(pluginName, trigId, -1)
        Dim lst = New List(Of HomeSeer.PluginSdk.Events.TrigActInfo)()
        If tai Is Nothing OrElse tai.Count = 0 Then Return lst.ToArray()
        For Each a As IPlugInAPI.strTrigActInfo In tai
            lst.Add(a.ToModernType)
        Next
        Return lst.ToArray()
    End Function

    Public Sub RegisterGenericEventCB(GenericType As String, pluginId As String) _
        Implements HomeSeer.PluginSdk.IHsController.RegisterGenericEventCB
        ' The generic callback wrappers always pass an empty string as the last gHSPI argument.
        gHSPI.RegisterGenericEventCB(GenericType, pluginId, "")
    End Sub

    Public Sub UnRegisterGenericEventCB(GenericType As String, pluginId As String) _
        Implements HomeSeer.PluginSdk.IHsController.UnRegisterGenericEventCB
        gHSPI.UnRegisterGenericEventCB(GenericType, pluginId, "")
    End Sub

    Public Sub RaiseGenericEventCB(GenericType As String, Parms As Object(), pluginId As String) _
        Implements HomeSeer.PluginSdk.IHsController.RaiseGenericEventCB
        gHSPI.RaiseGenericEventCB(GenericType, Parms, pluginId, "")
    End Sub

    Public Sub RegisterEventCB(evType As HomeSeer.PluginSdk.Constants.HSEvent, pluginId As String) _
        Implements HomeSeer.PluginSdk.IHsController.RegisterEventCB
        ' Registers through the by-ID variant with the modern HSEvent value as given.
        Call gHSPI.RegisterEventCBByID(evType, pluginId)
    End Sub
#End Region

#Region "Logging Wrappers"

    Public Sub WriteLog(logType As HomeSeer.PluginSdk.Logging.ELogType, message As String, pluginName As String,
                        Optional color As String = "") Implements HomeSeer.PluginSdk.IHsController.WriteLog
        ' The log type's enum name becomes the text type. Color is passed through, and the fixed 2
        ' and 0 arguments are the same on every call.
        WriteLogDetail(logType.ToString(), message, color, 2, pluginName, 0)
    End Sub

#End Region

#Region "Speech Wrappers"
    ''' <summary>
    ''' Plain pass-through to SpeakEx; the host defaults to empty when omitted.
    ''' </summary>
    Public Overloads Sub Speak(speechDevice As Integer, spokenText As String, wait As Boolean,
                               Optional host As String = "")
        Call SpeakEx(speechDevice, spokenText, wait, host)
    End Sub

    ''' <summary>
    ''' Explicitly named to meet the interface's SpeakProxy. It forwards every argument to this
    ''' class's own SpeakProxy.
    ''' </summary>
    Public Overloads Sub IHsController_SpeakProxy(speechDevice As Integer, spokenText As String, wait As Boolean,
                                                  Optional host As String = "") _
        Implements HomeSeer.PluginSdk.IHsController.SpeakProxy
        Call SpeakProxy(speechDevice, spokenText, wait, host)
    End Sub

    Public Overloads Function SpeakToFileV2(Text As String, Voice As String, FileName As String) As Boolean _
        Implements HomeSeer.PluginSdk.IHsController.SpeakToFile
        ' FixPath is applied only when a file name is supplied; Nothing is passed on to
        ' SpeakToFilelocal unchanged.
        If (Not FileName Is Nothing) Then
            FileName = Global_Utils.FixPath(FileName)
        End If


        Return SpeakToFilelocal(Text, Voice, FileName)
    End Function

    ''' <summary>
    ''' Returns the speaker instance list string from GetInstanceList as is.
    ''' </summary>
    Public Function GetSpeakerInstanceList() As String Implements HomeSeerAPI.IHSApplication.GetSpeakerInstanceList
        Return GetInstanceList()
    End Function

#End Region

End Class
End Namespace
