' Device look-ups by address and code, which the application object's plugin calls use.
Namespace SyvoNia
Partial Module Global_Utils
    ''' <summary>The first device (by ref) with this address, or Nothing.</summary>
    Public Function GetDeviceByAddress(ByVal sAddress As String) As Scheduler.Classes.DeviceClass
        SyncLock Scheduler.Global_Lists.DeviceListSL.SyncRoot
            For Each dv As Scheduler.Classes.DeviceClass In Scheduler.Global_Lists.DeviceListSL.Values
                If dv IsNot Nothing AndAlso dv.HSAddress = sAddress Then Return dv
            Next
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>The first device (by ref) with this code, or Nothing.</summary>
    Public Function GetDeviceByCode(ByVal sCode As String) As Scheduler.Classes.DeviceClass
        SyncLock Scheduler.Global_Lists.DeviceListSL.SyncRoot
            For Each dv As Scheduler.Classes.DeviceClass In Scheduler.Global_Lists.DeviceListSL.Values
                If dv IsNot Nothing AndAlso dv.HSCode = sCode Then Return dv
            Next
        End SyncLock
        Return Nothing
    End Function
End Module
End Namespace
