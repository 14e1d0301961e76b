' Builds a named-value store (clsDBStore) from a device object so the device can be written to the
' database, then checks that the store survives a serialize/deserialize round trip before
' returning it. The identity fields are copied in one guarded block, and a failure there cancels
' the whole conversion. The plug-in extra data is first round-tripped on its own and is added only
' if that test passes. Every later property sits in its own Try block, so a failure logs and drops
' just that field. A final round trip of the whole store decides whether the caller gets the store
' or Nothing.
Imports Scheduler
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports HomeSeerAPI.Enums
Imports SyvoNia.Extensions
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Data.SQLite
Imports Newtonsoft.Json

Namespace SyvoNia.AlvoTra
Partial Public Class AlvoTrabaseOld

#Region "Utilities"

    ''' <summary>
    ''' There are three outcomes. A Nothing device gives an empty store. A failure on the identity
    ''' fields, or in the final storage test, gives Nothing. Anything else gives the filled store.
    ''' Callers must handle both an empty store and Nothing.
    ''' </summary>
    Public Function DeviceToDBStore(ByRef dv As DeviceClass) As clsDBStore
        Dim d As New clsDBStore
        ' Holds the key currently being added, so every catch block can report which field failed.
        ' It is reassigned before each AddNamed call.
        Dim name As String = ""

        ' An empty store is returned here rather than Nothing. This lets a missing device be told
        ' apart from a device that failed conversion.
        If dv Is Nothing Then Return d

        ' These identity and location fields are treated as all-or-nothing. An exception on any
        ' one of them returns Nothing, so a store missing its reference, name or address is never
        ' returned.
        Try
            ' The colon puts two statements on one line: name is set first, then the value is
            ' added. That way name already holds the right key if the property read or AddNamed
            ' throws.
            name = "HSRef" : d.AddNamed(name, dv.HSRef)
            name = "HSName" : d.AddNamed(name, dv.HSName)
            ' The stored key is "HSAddress" but the value comes from HSmvarAddress. Code reading
            ' the store back must use the key, not the property name.
            name = "HSAddress" : d.AddNamed(name, dv.HSmvarAddress)
            name = "HSCode" : d.AddNamed(name, dv.HSCode)

            name = "HSInterface" : d.AddNamed(name, dv.HSInterface)
            name = "HSInterfaceInstance" : d.AddNamed(name, dv.HSInterfaceInstance)

            name = "HSLocation" : d.AddNamed(name, dv.HSLocation)
            name = "HSLocation2" : d.AddNamed(name, dv.HSLocation2)

            name = "Misc" : d.AddNamed(name, dv.Misc)

        Catch E As Exception
            ' An identity-field failure is logged both to the debug database log and to the
            ' monitor as an Error, because the device will not be stored at all.
            fDEBUG_DATABASE("Exception putting critical information (" & name & ") into DBStore object: " & E.Message)
            WriteMon("Error", "Exception putting critical information (" & name & ") into DBStore object: " & E.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try

        ' bytes is used only to test the plug-in data. The store receives the original
        ' HSPlugExtraData object, not these bytes.
        Dim bytes() As Byte = Nothing

        Try
            name = "HSPlugExtraData"
            bytes = Nothing
            ' When SerializeObject returns False, the plug-in data is left out with no log entry.
            ' Only exceptions or a failed deserialization produce a message.
            If SerializeObject(dv.HSPlugExtraData, bytes) Then

                ' First we do a test to ensure that we should save this
                Dim PEDtest As New PlugExtraData.clsPlugExtraData
                ' The serialized bytes are deserialized into a fresh clsPlugExtraData. Only if
                ' that succeeds is the live object added. This keeps plug-in data that cannot be
                ' read back from later breaking the whole store's round trip.
                Try
                    If SyvoNia.Global_Utils.DeSerializeObject(bytes, PEDtest) Then
                        d.AddNamed(name, dv.HSPlugExtraData)
                    Else
                        ' A False result from deserialization only warns and omits the field. The
                        ' remaining properties are still added and the store can still be saved.
                        WriteMon("Warning", "Could not save device PED for device " & dv.HSName & " Plugin: " & dv.HSInterface, "", 0, "HomeSeer", 0, True, 0, 0)
                    End If
                Catch E As Exception
                    ' "(Test Fail)" marks exceptions thrown while deserializing the test copy. The
                    ' outer handler below catches exceptions from reading the property or
                    ' serializing it.
                    fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & ")(Test Fail): " & E.Message)
                    WriteMon("Warning", "Exception putting Plug-In Data into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & ") - Plug-In Data may be lost. Ex=" & E.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                End Try

            End If
        Catch E As Exception
            ' Either way, the plug-in data is missing from this store, and the monitor warning
            ' says it may be lost. The method still continues with the remaining fields.
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
            WriteMon("Warning", "Exception putting Plug-In Data into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & ") - Plug-In Data may be lost. Ex=" & E.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        ' From here on, each property has its own Try block. A failure is written only to the
        ' debug log, not the monitor, and that key is simply absent from the store. Code that
        ' reads the store must tolerate missing keys.
        Try
            name = "HSAdditionalDisplayData"
            d.AddNamed(name, dv.HSAdditionalDisplayData)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSAssociatedDevices"
            d.AddNamed(name, dv.HSAssociatedDevices)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSAttention"
            d.AddNamed(name, dv.HSAttention)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSButtons"
            ' Button definitions are optional in the store. If they fail to add, the device is
            ' still stored without them.
            d.AddNamed(name, dv.HSButtons)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSCan_Dim"
            d.AddNamed(name, dv.HSCan_Dim)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSDevice_Type_String"
            d.AddNamed(name, dv.HSDevice_Type_String)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSDeviceType"
            d.AddNamed(name, dv.HSDeviceType)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSdevString"
            d.AddNamed(name, dv.HSdevString)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSdevValue"
            d.AddNamed(name, dv.HSdevValue)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSImage"
            d.AddNamed(name, dv.HSImage)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSImageLarge"
            d.AddNamed(name, dv.HSImageLarge)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSLast_Change"
            ' The last-change time is stored as read from the device. No conversion is done here.
            d.AddNamed(name, dv.HSLast_Change)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSRelationship"
            d.AddNamed(name, dv.HSRelationship)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSScaleText"
            d.AddNamed(name, dv.HSScaleText)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSScriptFunc"
            d.AddNamed(name, dv.HSScriptFunc)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSScriptName"
            d.AddNamed(name, dv.HSScriptName)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSStatus_Support"
            d.AddNamed(name, dv.HSStatus_Support)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSStringSelected"
            d.AddNamed(name, dv.HSStringSelected)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSUserNote"
            d.AddNamed(name, dv.HSUserNote)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "HSUserAccess"
            d.AddNamed(name, dv.HSUserAccess)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "ButtonScripts"
            d.AddNamed(name, dv.ButtonScripts)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "InvalidValue"
            ' InvalidValue and NEW_InvalidValue are stored under separate keys. Both are kept, and
            ' neither replaces the other.
            d.AddNamed(name, dv.InvalidValue)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "NEW_InvalidValue"
            d.AddNamed(name, dv.NEW_InvalidValue)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "NewDevString"
            ' NewDevString and NewDevValue are stored next to HSdevString and HSdevValue under
            ' their own keys. Restoring code must pick which pair to use.
            d.AddNamed(name, dv.NewDevString)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "NewDevValue"
            d.AddNamed(name, dv.NewDevValue)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "SettingChanged_Time"
            d.AddNamed(name, dv.SettingChanged_Time)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "VGPairs"
            ' The value pair collections are each added in their own block. A store can therefore
            ' pass the final test and be saved with one pair list and not the other.
            d.AddNamed(name, dv.VGPairs)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        Try
            name = "VSPairs"
            d.AddNamed(name, dv.VSPairs)
        Catch E As Exception
            fDEBUG_DATABASE("Exception putting [" & name & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & E.Message)
        End Try

        ' Final storage test: the whole store is serialized and then deserialized. If either step
        ' fails, including because of a field added above, Nothing is returned and the device is
        ' not saved.
        Try
            Dim bArray() As Byte = Nothing
            ' A False result from serialization is tagged [S] in the monitor message. This
            ' separates it from deserialization failures, which are tagged [D].
            If Not SerializeObject(d, bArray) Then
                WriteMon("Error", "Data for " & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & " (" & dv.HSRef.ToString & ") failed a database storage test [S] and will NOT be saved.", "", 0, "HomeSeer", 0, True, 0, 0)
                Return Nothing
            End If

            ' test2 only receives the deserialized copy to prove it can be read back. It is
            ' discarded, and the store that was tested is what gets returned.
            Dim test2 As New clsDBStore
            Try
                ' A False result from deserialization gives Nothing with the [D] tag.
                If Not SyvoNia.Global_Utils.DeSerializeObject(bArray, test2) Then
                    WriteMon("Error", "Data for " & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & " (" & dv.HSRef.ToString & ") failed a database storage test [D] and will NOT be saved.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Return Nothing
                End If
            Catch E As Exception
                ' An exception thrown during deserialization is also reported as [D], with the
                ' exception message appended.
                WriteMon("Error", "Data for " & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & " (" & dv.HSRef.ToString & ") failed a database storage test [D] and will NOT be saved. Ex=" & E.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Return Nothing
            End Try
        Catch E As Exception
            ' This outer handler catches exceptions from the serialization step, so they are
            ' reported with the [S] tag.
            WriteMon("Error", "Data for " & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & " (" & dv.HSRef.ToString & ") failed a database storage test [S] and will NOT be saved. Ex=" & E.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try

        ' Reached only after every storage test has passed. The same store instance that was
        ' serialized is returned, not the deserialized copy.
        Return d
    End Function

#End Region

End Class
End Namespace
