' Converts a device record of the model into the plugin SDK's feature form (Scheduler.Util.Devices).
Imports System.Runtime.CompilerServices
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeerAPI

Namespace Global.Scheduler.Util.Devices

Public Module Converters

    ''' <summary>
    ''' The device as a feature: its names, value, the plugin's extra data and one status graphic per
    ''' value/graphic pair, labelled with the status text of that value.
    ''' </summary>
    Public Function ToModernFeature(dv As Classes.DeviceClass) As HsFeature
        If dv Is Nothing Then Return Nothing
        Dim f As New HsFeature(dv.HSRef)
        f.SetPropertyByType(EProperty.Name, dv.HSName)
        f.SetPropertyByType(EProperty.Location, dv.HSLocation)
        f.SetPropertyByType(EProperty.Location2, dv.HSLocation2)
        f.SetPropertyByType(EProperty.Value, dv.HSdevValue)
        f.SetPropertyByType(EProperty.Status, dv.HSdevString)
        f.SetPropertyByType(EProperty.Version, dv.Version)
        f.SetPropertyByType(EProperty.PlugExtraData, dv.GetPropertyByType(EProperty.PlugExtraData))
        Dim graphics As New StatusGraphicCollection
        For Each vg As VSVGPairs.VGPair In dv.VGPairs.GetAllPairs
            Dim g As StatusGraphic
            If vg.PairType = VSVGPairs.VSVGPairType.Range Then
                g = New StatusGraphic(vg.Graphic, vg.RangeStart, vg.RangeEnd)
            Else
                g = New StatusGraphic(vg.Graphic, vg.Set_Value, dv.VSPairs.GetString(vg.Set_Value, dv.HSScaleText, dv.HSAdditionalDisplayData))
            End If
            graphics.Add(g)
        Next
        f.SetPropertyByType(EProperty.StatusGraphics, graphics)
        Return f
    End Function

    ''' <summary>
    ''' The device (the root of its features) in the plugin SDK's form: names, address, code, owning
    ''' interface, value and status, relationship, the plugin's extra data and the refs of its features
    ''' (Features stays empty).
    ''' </summary>
    Public Function ToModernDevice(dv As Classes.DeviceClass) As HsDevice
        If dv Is Nothing Then Return Nothing
        Dim d As New HsDevice(dv.HSRef)
        d.SetPropertyByType(EProperty.Name, dv.HSName)
        d.SetPropertyByType(EProperty.Location, dv.HSLocation)
        d.SetPropertyByType(EProperty.Location2, dv.HSLocation2)
        d.SetPropertyByType(EProperty.Address, dv.HSAddress)
        d.SetPropertyByType(EProperty.Code, dv.HSCode)
        d.SetPropertyByType(EProperty.Interface, dv.HSInterface)
        d.SetPropertyByType(EProperty.Value, dv.HSdevValue)
        d.SetPropertyByType(EProperty.Status, dv.HSdevString)
        d.SetPropertyByType(EProperty.Relationship, CType(CInt(dv.HSRelationship), ERelationship))
        d.SetPropertyByType(EProperty.AssociatedDevices, New HashSet(Of Integer)(If(dv.HSAssociatedDevices, New Integer() {})))
        d.SetPropertyByType(EProperty.PlugExtraData, dv.GetPropertyByType(EProperty.PlugExtraData))
        Return d
    End Function

    ' The control kinds of the legacy API and of the plugin SDK, in pairs.
    Private ReadOnly ControlTypes As (Legacy As Enums.CAPIControlType, Sdk As EControlType)() = {
        (Enums.CAPIControlType.Button, EControlType.Button),
        (Enums.CAPIControlType.ValuesRange, EControlType.ValueRangeDropDown),
        (Enums.CAPIControlType.ValuesRangeSlider, EControlType.ValueRangeSlider),
        (Enums.CAPIControlType.List_Text_from_List, EControlType.TextList),
        (Enums.CAPIControlType.TextBox_Number, EControlType.TextBoxNumber),
        (Enums.CAPIControlType.TextBox_String, EControlType.TextBoxString),
        (Enums.CAPIControlType.Color_Picker, EControlType.ColorPicker),
        (Enums.CAPIControlType.Radio_Option, EControlType.Radio)}

    ''' <summary>
    ''' The member of enum T whose name, without underscores, is the name given (its zero member,
    ''' "not specified", when none is): the control uses of the two APIs are named alike.
    ''' </summary>
    Private Function ByName(Of T As Structure)(name As String) As T
        For Each v As T In [Enum].GetValues(GetType(T))
            If String.Equals(v.ToString.Replace("_", ""), name.Replace("_", ""), StringComparison.OrdinalIgnoreCase) Then Return v
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A control pair as the plugin SDK's status control: its value or range (with the range's
    ''' text options), label, use, kind and place.
    ''' </summary>
    <Extension()> Public Function ToStatusControl(p As VSVGPairs.VSPair) As StatusControl
        If p Is Nothing Then Return Nothing
        Dim c As New StatusControl(ControlTypes.FirstOrDefault(Function(t) t.Legacy = p.Render).Sdk)
        If c.ControlType = 0 Then c.ControlType = EControlType.NotSpecified
        c.ControlUse = ByName(Of EControlUse)(p.ControlUse.ToString)
        c.Label = If(p.Status, "")
        c.HasAdditionalData = p.HasAdditionalData
        If p.Render_Location IsNot Nothing Then c.Location = New ControlLocation(p.Render_Location.Row, p.Render_Location.Column, p.Render_Location.ColumnSpan)
        If p.PairType = VSVGPairs.VSVGPairType.Range Then
            c.IsRange = True
            c.TargetRange = New ValueRange(p.RangeStart, p.RangeEnd) With {.Prefix = p.RangeStatusPrefix, .Suffix = p.RangeStatusSuffix, .DecimalPlaces = p.RangeStatusDecimals}
        Else
            c.TargetValue = p.Value
        End If
        Return c
    End Function

    ''' <summary>
    ''' A graphic pair as the plugin SDK's status graphic, for its value or range.
    ''' </summary>
    <Extension()> Public Function ToStatusGraphic(p As VSVGPairs.VGPair) As StatusGraphic
        If p Is Nothing Then Return Nothing
        Dim g As StatusGraphic
        If p.PairType = VSVGPairs.VSVGPairType.Range Then
            g = New StatusGraphic(p.Graphic, p.RangeStart, p.RangeEnd)
            If p.Range IsNot Nothing Then g.TargetRange.Prefix = p.Range.RangeStatusPrefix : g.TargetRange.Suffix = p.Range.RangeStatusSuffix : g.TargetRange.DecimalPlaces = p.Range.RangeStatusDecimals
        Else
            g = New StatusGraphic(p.Graphic, p.Set_Value)
        End If
        g.HasAdditionalData = p.HasAdditionalData
        Return g
    End Function

    ''' <summary>
    ''' A control request of the plugin SDK as the legacy API's control of the device.
    ''' </summary>
    <Extension()> Public Function ToCapiControl(e As ControlEvent) As CAPI.CAPIControl
        If e Is Nothing Then Return Nothing
        Dim c As New CAPI.CAPIControl(e.TargetRef)
        c.CCIndex = e.CCIndex
        c.Label = If(e.Label, "")
        c.ControlValue = e.ControlValue
        c.ControlString = If(e.ControlString, "")
        c.ControlUse = ByName(Of ePairControlUse)(e.ControlUse.ToString)
        c.ControlType = ControlTypes.FirstOrDefault(Function(t) t.Sdk = e.ControlType).Legacy
        If c.ControlType = 0 Then c.ControlType = Enums.CAPIControlType.Not_Specified
        Return c
    End Function

End Module

''' <summary>
''' A device's control pairs as the plugin SDK's status controls.
''' </summary>
Public Module Controls
    Public Function GetStatusControlCollection(dv As Classes.DeviceClass) As List(Of StatusControl)
        Return dv.VSPairs.GetControlPairs.Select(Function(p) p.ToStatusControl).ToList
    End Function
End Module

''' <summary>
''' Whether a device record is a device (a root or standalone) or a feature of one.
''' </summary>
Public Module Identification
    Public Function IsDevice(dv As Classes.DeviceClass) As Boolean
        Return dv IsNot Nothing AndAlso (dv.HSRelationship = Enums.eRelationship.Parent_Root OrElse dv.HSRelationship = Enums.eRelationship.Standalone)
    End Function

    Public Function IsFeature(dv As Classes.DeviceClass) As Boolean
        Return dv IsNot Nothing AndAlso dv.HSRelationship = Enums.eRelationship.Child
    End Function
End Module

End Namespace
