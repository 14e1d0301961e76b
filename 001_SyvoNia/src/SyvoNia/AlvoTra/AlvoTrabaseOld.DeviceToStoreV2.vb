' Turns a device object into a clsDBStoreV2 of named entries that is ready to be stored, and
' checks that the result survives a serialize/deserialize round trip before handing it back. Core
' identity fields are copied first, then the device's plug-in extra data, then a long list of
' optional properties. The local s always holds the key being copied, so every error message names
' the field that failed. A core-field failure or a failed round trip returns Nothing. Failures on
' plug-in data or optional properties only drop that one key, and the rest of the store is still
' returned.
Imports HomeSeerAPI
Imports Scheduler

Namespace SyvoNia.AlvoTra
Partial Public Class AlvoTrabaseOld
	''' <summary>
	''' There are three outcomes: an empty store when dv is Nothing, Nothing when a core field or
	''' the final storage test fails, or the filled store. Callers must treat Nothing as "do not
	''' save" and an empty store as "no device".
	''' </summary>
	Private Function DeviceToDBStoreV2(ByRef dv As Scheduler.Classes.DeviceClass) As clsDBStoreV2
		Dim ds As New clsDBStoreV2
		' An empty store is returned here, not Nothing, so a missing device is not reported as a
		' storage failure.
		If dv Is Nothing Then Return ds
		' s is set before each AddNamed, so every catch block below reports the exact key that was
		' being added when the exception occurred.
		Dim s As String = ""
		' All core fields share one Try. An exception on any of them abandons the whole
		' conversion, logs an Error to the monitor and the debug log, and returns Nothing, because
		' a store without these fields is not worth saving.
		Try
			s = "HSRef"
			ds.AddNamed(s, dv.HSRef)

			s = "HSName"
			ds.AddNamed(s, dv.HSName)

			s = "HSAddress"
			' The stored key is "HSAddress" even though the value comes from HSmvarAddress.
			' Readers of the store must use the key name, not the property name.
			ds.AddNamed(s, dv.HSmvarAddress)

			s = "HSCode"
			ds.AddNamed(s, dv.HSCode)

			s = "HSInterface"
			ds.AddNamed(s, dv.HSInterface)

			s = "HSInterfaceInstance"
			ds.AddNamed(s, dv.HSInterfaceInstance)

			s = "HSLocation"
			ds.AddNamed(s, dv.HSLocation)

			s = "HSLocation2"
			ds.AddNamed(s, dv.HSLocation2)

			s = "Misc"
			ds.AddNamed(s, dv.Misc)

		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting critical information (" & s & ") into DBStore object: " & ex.Message)
			WriteMon("Error", "Exception putting critical information (" & s & ") into DBStore object: " & ex.Message, "", 0, "HubServer", 0, True, 0, 0)
			Return Nothing
		End Try

		' The plug-in extra data is rebuilt as a clsPlugExtraDataV2 rather than stored directly.
		' Any failure in this block only logs a warning, and the store is returned without the
		' "HSPlugExtraData" key.
		Try
			s = "HSPlugExtraData"

			Dim buf() As Byte = Nothing
			Dim plugdata As New clsPlugExtraDataV2
			' If the device has no extra data object, hsped is Nothing and the GetNamedKeys call
			' throws. The outer catch then logs that plug-in data may be lost.
			Dim hsped As PlugExtraData.clsPlugExtraData = dv.HSPlugExtraData
			Dim prop As String()
			' Named entries are copied key by key in the order GetNamedKeys returns them. A
			' Nothing key array is skipped rather than treated as an error.
			prop = hsped.GetNamedKeys
			If prop IsNot Nothing Then
				For i = 0 To prop.Count - 1
					plugdata.AddNamed(prop(i), hsped.GetNamed(prop(i)))
				Next
			End If
			Dim props() As Object
			' Unnamed entries are appended after the named ones, in their original order. A
			' Nothing array means there are none to copy.
			props = hsped.GetAllUnNamed
			If props IsNot Nothing Then
				For i = 0 To props.Count - 1
					plugdata.AddUnNamed(props(i))
				Next
			End If
			' This is a per-field storage test: the copy is serialized to bytes and then
			' deserialized into a fresh object. If serialization fails, a warning is logged and
			' the key is left out of the store.
			If SerializeObject(plugdata, buf) Then
				Dim h2 As New clsPlugExtraDataV2
				Try
					' The deserialized copy h2 is what gets stored, not plugdata. The store
					' therefore holds exactly what came back through serialization.
					If SyvoNia.Global_Utils.DeSerializeObject(buf, h2) Then
						ds.AddNamed(s, h2)
					Else
						WriteMon("Warning", "Unable to load PED for device(2) " & dv.HSName & " PLugin: " & dv.HSInterface, "", 0, "HubServer", 0, True, 0, 0)
					End If
				Catch ex As Exception
					' An exception while deserializing is caught here, separately from the outer
					' catch, so the message is tagged "(Test Fail)". This distinguishes a bad
					' round trip from a failure while reading the device's data.
					fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & ")(Test Fail): " & ex.Message)
					WriteMon("Warning", "Exception putting Plug-In Data into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & ") - Plug-In Data may be lost. Ex=" & ex.Message, "", 0, "HubServer", 0, True, 0, 0)
				End Try
			Else
				WriteMon("Warning", "Unable to serialize PED data for device, so data will not be read " & dv.HSName & " Plugin: " & dv.HSInterface, "", 0, "HubServer", 0, True, 0, 0)
			End If
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
			WriteMon("Warning", "Exception putting Plug-In Data into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & ") - Plug-In Data may be lost. Ex=" & ex.Message, "", 0, "HubServer", 0, True, 0, 0)
		End Try

		' From here on, each optional property has its own Try. A failure is written only to the
		' debug log, not the monitor, and just that key is missing from the store; the remaining
		' properties are still copied.
		Try
			s = "HSAdditionalDisplayData"
			ds.AddNamed(s, dv.HSAdditionalDisplayData)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSAssociatedDevices"
			ds.AddNamed(s, dv.HSAssociatedDevices)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSAttention"
			ds.AddNamed(s, dv.HSAttention)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSButtons"
			ds.AddNamed(s, dv.HSButtons)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSCan_Dim"
			ds.AddNamed(s, dv.HSCan_Dim)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSDevice_Type_String"
			ds.AddNamed(s, dv.HSDevice_Type_String)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSDeviceType"
			ds.AddNamed(s, dv.HSDeviceType)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSdevString"
			ds.AddNamed(s, dv.HSdevString)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSdevValue"
			ds.AddNamed(s, dv.HSdevValue)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSImage"
			ds.AddNamed(s, dv.HSImage)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSImageLarge"
			ds.AddNamed(s, dv.HSImageLarge)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSLast_Change"
			ds.AddNamed(s, dv.HSLast_Change)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSRelationship"
			ds.AddNamed(s, dv.HSRelationship)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSScaleText"
			ds.AddNamed(s, dv.HSScaleText)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSScriptFunc"
			ds.AddNamed(s, dv.HSScriptFunc)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSScriptName"
			ds.AddNamed(s, dv.HSScriptName)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSStatus_Support"
			ds.AddNamed(s, dv.HSStatus_Support)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSStringSelected"
			ds.AddNamed(s, dv.HSStringSelected)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSUserNote"
			ds.AddNamed(s, dv.HSUserNote)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "HSUserAccess"
			ds.AddNamed(s, dv.HSUserAccess)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "ButtonScripts"
			ds.AddNamed(s, dv.ButtonScripts)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "InvalidValue"
			ds.AddNamed(s, dv.InvalidValue)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "NEW_InvalidValue"
			ds.AddNamed(s, dv.NEW_InvalidValue)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "NewDevString"
			ds.AddNamed(s, dv.NewDevString)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "NewDevValue"
			ds.AddNamed(s, dv.NewDevValue)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "SettingChanged_Time"
			ds.AddNamed(s, dv.SettingChanged_Time)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "VGPairs"
			ds.AddNamed(s, dv.VGPairs)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		Try
			s = "VSPairs"
			ds.AddNamed(s, dv.VSPairs)
		Catch ex As Exception
			fDEBUG_DATABASE("Exception putting [" & s & "] into DBStore for Ref=" & dv.HSRef.ToString & " (" & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & "): " & ex.Message)
		End Try

		' Exceptions for HSLinkedDevice and HSVoiceCommand are swallowed with no log entry at all,
		' so a missing key here leaves no trace.
		Try
			s = "HSLinkedDevice"
			ds.AddNamed(s, dv.HSLinkedDevice)
		Catch ex As Exception
		End Try

		Try
			s = "HSVoiceCommand"
			ds.AddNamed(s, dv.HSVoiceCommand)
		Catch ex As Exception
		End Try

		' This is the final storage test for the whole store: ds is serialized to bytes and then
		' deserialized into ds2. Only success matters here; ds2 is discarded afterwards.
		Try
			Dim buf() As Byte = Nothing
			' A False result from serialization rejects the device with tag [S]. The store is not
			' returned, so nothing partial is saved.
			If SerializeObject(ds, buf) = False Then
				WriteMon("Error", "Data for " & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & " (" & dv.HSRef.ToString & ") failed a database storage test [S] and will NOT be saved.", "", 0, "HubServer", 0, True, 0, 0)
				Return Nothing
			Else
				Dim ds2 As New clsDBStoreV2
				Try
					' Deserialization failure, whether reported as False or as an exception in the
					' inner catch, is tagged [D]. This separates it from serialization problems in
					' the log.
					If SyvoNia.Global_Utils.DeSerializeObject(buf, ds2) = False Then
						WriteMon("Error", "Data for " & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & " (" & dv.HSRef.ToString & ") failed a database storage test [D] and will NOT be saved.", "", 0, "HubServer", 0, True, 0, 0)
						Return Nothing
					End If
				Catch ex2 As Exception
					WriteMon("Error", "Data for " & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & " (" & dv.HSRef.ToString & ") failed a database storage test [D] and will NOT be saved. Ex=" & ex2.Message, "", 0, "HubServer", 0, True, 0, 0)
					Return Nothing
				End Try
			End If
		Catch ex2 As Exception
			' Exceptions not caught by the inner Try, such as one thrown by SerializeObject
			' itself, arrive here and are also reported as [S].
			WriteMon("Error", "Data for " & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & " (" & dv.HSRef.ToString & ") failed a database storage test [S] and will NOT be saved. Ex=" & ex2.Message, "", 0, "HubServer", 0, True, 0, 0)
			Return Nothing
		End Try

		' The original ds is returned, not the round-tripped ds2. The caller gets the live
		' objects, which have already been shown to serialize and deserialize.
		Return ds

	End Function

End Class
End Namespace
