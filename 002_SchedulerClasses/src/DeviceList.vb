' The device list requests of DV_Request and the enumeration it returns.

''' <summary>
''' What DV_Request is asked for; spellings of one request share one value.
''' </summary>
Public Enum DeviceList_Request As Integer
    All = 0
    AllDevices = 0
    All_Devices = 0
    Devices_All = 0
    All_Device_Types = 0
    GetAll = 0
    Everything = 0
    Get_Enumerator = 0
    DV_REQ_ENUMA = 0
    DV_REQ_ENUMU = 0
    GetHeirarchy = 0
    Active = 0
    None = 0
    PopulateDeviceLists = 0
    REQ_By_Name_And_Location_VC = 0
    Add_Device = 1
    AddDevice = 1
    Add_Dev = 1
    Add_New = 1
    NewDevice = 1
    create = 1
    clear = 2
    root_devices_for_main_page = 3
End Enum

''' <summary>
''' A snapshot of the devices (those that pass the filter), read with GetNext until Finished.
''' </summary>
Public Class clsDeviceEnumeration
    Private mDevices As New List(Of DeviceClass)
    Private mIndex As Integer

    Public Sub New(Filter As Func(Of DeviceClass, Boolean))
        SyncLock Global_Lists.DeviceListSL.SyncRoot
            For Each dv As DeviceClass In Global_Lists.DeviceListSL.Values
                If dv IsNot Nothing AndAlso (Filter Is Nothing OrElse Filter(dv)) Then mDevices.Add(dv)
            Next
        End SyncLock
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return mDevices.Count
        End Get
    End Property

    Public ReadOnly Property Finished As Boolean
        Get
            Return mIndex >= mDevices.Count
        End Get
    End Property

    ''' <summary>
    ''' The devices of the snapshot, all at once.
    ''' </summary>
    Public Function LocalCopy() As DeviceClass()
        Return mDevices.ToArray
    End Function

    Public Function GetNext() As DeviceClass
        If Finished Then Return Nothing
        mIndex += 1
        Return mDevices(mIndex - 1)
    End Function

    Public Sub Restart()
        mIndex = 0
    End Sub
End Class
