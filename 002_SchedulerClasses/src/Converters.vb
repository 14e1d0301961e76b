' Converts a device record of the model into the plugin SDK's feature form (Scheduler.Util.Devices).
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeerAPI

Namespace Global.Scheduler.Util.Devices

Public Module Converters

    ''' <summary>
    ''' The device as a feature: its names, value and one status graphic per value/graphic pair,
    ''' labelled with the status text of that value.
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
    ''' interface, value and status, relationship and the refs of its features (Features stays empty).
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
        Return d
    End Function

End Module

End Namespace
