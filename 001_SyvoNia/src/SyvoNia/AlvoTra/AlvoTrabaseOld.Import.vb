' Import of a device record of the first legacy .hsd format (object version 100 and below).
Imports Scheduler.Classes

Namespace SyvoNia.AlvoTra
Partial Public Class AlvoTrabaseOld

    ''' <summary>
    ''' The first format holds the same named values as the second: read through DBStoreToDeviceV2.
    ''' </summary>
    Private Function DBStoreToDevice(ByRef DBS As clsDBStore) As DeviceClass
        If DBS Is Nothing Then Return Nothing
        Dim DBS2 As New clsDBStoreV2
        For Each key As String In DBS.GetNamedKeys
            DBS2.AddNamed(key, DBS.GetNamed(key))
        Next
        Return DBStoreToDeviceV2(DBS2)
    End Function

End Class
End Namespace
