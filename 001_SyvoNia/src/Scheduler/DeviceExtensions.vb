' The place of a device's features in the devices page's order (DisplayIndex), set at load for those
' that have none yet.
Imports Scheduler.Classes

Namespace Scheduler.Modules

Public Module DeviceExtensions

    ''' <summary>
    ''' A parent's features that have no place yet (DisplayIndex 0) get the next places after the
    ''' highest one, in the order of the parent's feature list.
    ''' </summary>
    Public Sub CheckInitDevicePriority(ByVal dv As DeviceClass)
        If dv Is Nothing OrElse dv.HSAssociatedDevices Is Nothing Then Exit Sub
        If dv.HSRelationshipRaw = HomeSeerAPI.Enums.eRelationship.Child Then Exit Sub
        Dim features As New List(Of DeviceClass)
        For Each r As Integer In dv.HSAssociatedDevices
            Dim f As DeviceClass = Global_Utils.GetDeviceByRef(r)
            If f IsNot Nothing Then features.Add(f)
        Next
        Dim iLast As Integer = 0
        For Each f As DeviceClass In features
            iLast = Math.Max(iLast, f.DisplayIndex)
        Next
        For Each f As DeviceClass In features
            If f.DisplayIndex < 1 Then
                iLast += 1
                f.DisplayIndex = iLast
            End If
        Next
    End Sub

End Module

End Namespace
