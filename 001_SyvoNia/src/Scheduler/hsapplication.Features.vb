Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports HS = Scheduler
Imports Scheduler
Imports System.Data.SQLite
Imports System.Collections.Generic
Imports System.Runtime.Remoting.Messaging
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.HttpUtility
Imports HomeSeer.PluginSdk
Imports HomeSeerAPI
Imports SyvoNia
Imports SyvoNia.AlvoTra

Namespace Scheduler
Partial Public Class hsapplication
	Inherits HSCF.Communication.ScsServices.Service.ScsService
	Implements HomeSeer.PluginSdk.IHsController
	Implements HomeSeerAPI.IHSApplication

	''' <summary>
	''' Returns the references of all features in the system.
	''' </summary>
	''' <returns>A list of the references of all features.</returns>
	Public Function GetAllFeatureRefs() As List(Of Integer) Implements HomeSeer.PluginSdk.IHsController.GetAllFeatureRefs

		Dim DevEnumer As Classes.clsDeviceEnumeration = GetDeviceEnumerator()
		Dim result As New List(Of Integer)

		While Not DevEnumer.Finished
			Dim dv As Classes.DeviceClass = DevEnumer.GetNext()
			' Devices and any relationship other than Feature are skipped.
			If dv.HSRelationshipRaw <> Enums.eRelationship.Feature Then
				Continue While
			End If
			result.Add(dv.HSRef)
		End While

		Return result
	End Function

	''' <summary>
	''' Returns all devices/features and children references, the support the specified interface.
	''' </summary>
	''' <param name="interfaceName">The case-insensitive name of the interface, all devices/features that implement this interface will be returned. This will never be null or an empty string.</param>
	''' <returns>An enumeration of all devices/features or device-only references that supports the specified interface.</returns>
	''' <remarks>Programmers should use this to get HomeSeer devices or features which share a common interface for codedialogs, triggers, conditions, or actions that can be used on multiple devices or features.</remarks>
	Public Function GetRefsByInterface(ByVal interfaceName As String, Optional deviceOnly As Boolean = False) As List(Of Integer) _
	 Implements HomeSeer.PluginSdk.IHsController.GetRefsByInterface

		Dim DevEnumer As Classes.clsDeviceEnumeration = GetDeviceEnumerator()
		Dim result As New List(Of Integer)

		While Not DevEnumer.Finished
			Dim dv As Classes.DeviceClass = DevEnumer.GetNext()
			' Both sides are lowered, so the interface match ignores case.
			If dv.HSInterface.ToLower() <> interfaceName.ToLower() Then
				Continue While
			End If
			' With deviceOnly, features are skipped. Anything else that matches the interface is
			' kept.
			If deviceOnly And dv.HSRelationshipRaw = Enums.eRelationship.Feature Then
				Continue While
			End If
			result.Add(dv.HSRef)
		End While

		Return result
	End Function

	''' <summary>
	''' Returns a dictionary where the keys are the reference and the values are a specific property for each devices/features that implements that specified interface.
	''' </summary>
	''' <param name="interfaceName">The case-insensitive name of the interface, all devices/features that implement this interface will be returned. This will never be null or an empty string.</param>
	''' <param name="devProp">An enumerated property to return for all references that support the specific interface.</param>
	''' <param name="deviceOnly">When <c>True</c>, returns only devices that implement the interface, and not children features. When False, returns both devives and features.</param>
	''' <returns>A dictionary where the Key=devices/features Ref and Value=specified enumerated property.</returns>
	''' <remarks>Programmers can use this to get HomeSeer device or feature properties that implement a common interface for codedialogs, triggers, conditions, or actions that can be used on multiple devices or features.</remarks>
	Public Function GetPropertyByInterface(ByVal interfaceName As String, devProp As HomeSeer.PluginSdk.Devices.EProperty, Optional deviceOnly As Boolean = False) As Dictionary(Of Integer, Object) _
	  Implements HomeSeer.PluginSdk.IHsController.GetPropertyByInterface

		Dim DevEnumer As Classes.clsDeviceEnumeration = GetDeviceEnumerator()
		Dim result As New Dictionary(Of Integer, Object)

		While Not DevEnumer.Finished
			Dim dv As Classes.DeviceClass = DevEnumer.GetNext()
			If dv.HSInterface.ToLower() <> interfaceName.ToLower() Then
				Continue While
			End If
			If deviceOnly And dv.HSRelationshipRaw = Enums.eRelationship.Feature Then
				Continue While
			End If

			' Add throws on a repeated key, so this relies on each ref being listed only once.
			result.Add(dv.HSRef, dv.GetPropertyByType(devProp))
		End While

		Return result
	End Function

	Public Function GetNameByRef(devRef As Integer) As String Implements IHsController.GetNameByRef
		Return DeviceName(devRef)
	End Function

	''' <summary>
	''' Checks if a feature's current value is valid if it implements the ValueRange4 interface.
	''' </summary>
	''' <param name="devRef">A reference to a device or feature that implements the ValueRange4 interface.</param>
	''' <returns><c>False</c> if the current feature's value is invalid, <c>True</c> if the current feature's value is valid.</returns>
	Public Function IsFeatureValueValid(devRef As Integer) As Boolean Implements HomeSeer.PluginSdk.IHsController.IsFeatureValueValid
		Try
			' Devices and features share one list, keyed by "K" plus the ref.
			Dim dv As Classes.DeviceClass = CType(DeviceListSync.Item("K" & devRef.ToString), Classes.DeviceClass)
			Return dv.IsValueValid()
		Catch ex As Exception
			' An unknown ref also gives False, so the caller cannot tell a missing ref from an
			' invalid value.
			Return False
		End Try
	End Function

	''' <summary>
	''' Returns a property from a device or feature.
	''' </summary>
	''' <param name="devOrFeatRef">The device or feature reference to get the property from.</param>
	''' <param name="prop">An enumerated device or feature property value to return.</param>
	''' <returns>The value of the property or null.</returns>
	Public Function GetPropertyByRef(devOrFeatRef As Integer, prop As HomeSeer.PluginSdk.Devices.EProperty) As Object Implements HomeSeer.PluginSdk.IHsController.GetPropertyByRef
		Try
			Dim dv As Classes.DeviceClass = CType(DeviceListSync.Item("K" & devOrFeatRef.ToString), Classes.DeviceClass)
			Return dv.GetPropertyByType(prop)
		Catch ex As Exception
			' Nothing stands for both an unknown ref and a property whose value is Nothing.
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Checks if the Misc flag is turned on for this Ref
	''' </summary>
	''' <param name="devOrFeatRef"></param>
	''' <param name="miscFlag"></param>
	''' <returns></returns>
	Public Function IsFlagOnRef(devOrFeatRef As Integer, miscFlag As HomeSeer.PluginSdk.Devices.EMiscFlag) As Boolean Implements HomeSeer.PluginSdk.IHsController.IsFlagOnRef
		Try
			Dim dv As Classes.DeviceClass = CType(DeviceListSync.Item("K" & devOrFeatRef.ToString), Classes.DeviceClass)
			Return dv.MISC_Check(Nothing, miscFlag)
		Catch ex As Exception
			' An unknown ref reads as a flag that is off.
			Return False
		End Try
	End Function

	''' <summary>
	''' Checks if a ref is a device or feature
	''' </summary>
	''' <param name="devRef">Device or feature ref to check</param>
	''' <returns>True if the this ref is a device</returns>
	''' <remarks>
	''' Returns false if the ref does not exist
	''' </remarks>
	Public Function IsRefDevice(devRef As Integer) As Boolean Implements HomeSeer.PluginSdk.IHsController.IsRefDevice

		' Refs below 1 are rejected without a lookup.
		If devRef < 1 Then Return False

		Dim dv As Classes.DeviceClass = Nothing
		Try
			dv = CType(DeviceListSync.Item("K" & devRef.ToString), Classes.DeviceClass)
		Catch ex As Exception
			'ignore error and return false
			dv = Nothing
		End Try
		If dv Is Nothing Then Return False
		' Any relationship other than Feature counts as a device.
		Return dv.HSRelationshipRaw <> Enums.eRelationship.Feature
	End Function

	''' <summary>
	''' Retrieves a feature from the system. 
	''' </summary>
	''' <param name="featRef">The reference to the feature to retrieve.</param>
	''' <returns>If a feature with the ref is found, then the feature object, otherwise Null.</returns>
	Public Function GetFeatureByRef(featRef As Integer) As HomeSeer.PluginSdk.Devices.HsFeature _
	 Implements HomeSeer.PluginSdk.IHsController.GetFeatureByRef
		Try
			Dim dv As Classes.DeviceClass = Nothing
			dv = CType(DeviceListSync.Item("K" & featRef.ToString), Classes.DeviceClass)
			Return Scheduler.Util.Devices.Converters.ToModernFeature(dv)
		Catch ex As Exception
			' Errors are logged and the caller gets Nothing instead of an exception.
			WriteMon("Error", String.Format("Error while getting feature {0} : {1}", featRef, ex.Message))
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Retrieves a feature from the system. 
	''' </summary>
	''' <param name="featCode">The Code of the feature to retrieve.</param>
	''' <returns>If a feature with the ref is found, then the feature object, otherwise Null.</returns>
	Public Function GetFeatureByCode(featCode As String) As HomeSeer.PluginSdk.Devices.HsFeature _
	 Implements HomeSeer.PluginSdk.IHsController.GetFeatureByCode
		Try
			Dim dv = SyvoNia.Global_Utils.GetDeviceByCode(featCode)
			If dv Is Nothing Then
				' A missing code is logged at Info level. The address lookup below returns Nothing
				' without logging.
				WriteMon(Logging.ELogType.Info, "Plugin", $"GetFeatureByCode: No feature found with code {featCode}")
				Return Nothing
			End If

			Return Scheduler.Util.Devices.Converters.ToModernFeature(dv)
		Catch ex As Exception
			WriteMon("Error", $"GetFeatureByCode: Error while getting feature with code {featCode} : {ex.Message}")
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Retrieves a feature from the system. 
	''' </summary>
	''' <param name="featAddress">The Address of the feature to retrieve.</param>
	''' <returns>If a feature with the ref is found, then the feature object, otherwise Null.</returns>
	Public Function GetFeatureByAddress(featAddress As String) As HomeSeer.PluginSdk.Devices.HsFeature _
	 Implements HomeSeer.PluginSdk.IHsController.GetFeatureByAddress
		Try
			Dim dv = SyvoNia.Global_Utils.GetDeviceByAddress(featAddress)
			If dv Is Nothing Then
				Return Nothing
			End If

			Dim feat = Scheduler.Util.Devices.Converters.ToModernFeature(dv)

			Return feat

		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Updates device properties by the device ref.
	''' </summary>
	''' <param name="devRef">The ref of the device to update.</param>
	''' <param name="changes">The list of properties to update and their new value.</param>
	''' <returns>The device object that was updated or null.</returns>
	''' <exception cref="ArgumentException">Throws this exception if one of the property is invalid for the type.</exception>
	Public Function UpdateDeviceByRef(devRef As Integer, changes As Dictionary(Of Devices.EProperty, Object)) As HomeSeer.PluginSdk.Devices.HsDevice Implements HomeSeer.PluginSdk.IHsController.UpdateDeviceByRef

		Dim dv As Classes.DeviceClass = Nothing
		Try
			dv = CType(DeviceListSync.Item("K" & devRef.ToString), Classes.DeviceClass)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then Return Nothing
		' Features must go through UpdateFeatureByRef; this check runs before any change is made.
		If dv.HSRelationshipRaw = Enums.eRelationship.Feature Then Throw New Exception($"Ref {devRef} is a feature.  Please use UpdateFeatureByRef()")

		Dim UpdateLastChange As Boolean = False
		' Value is applied before the loop so it is set ahead of every other property whatever
		' order the dictionary yields. It sits outside the per-property Try, so a failure here
		' reaches the caller and nothing is saved.
		If changes.ContainsKey(Devices.EProperty.Value) Then dv.SetPropertyByType(Devices.EProperty.Value, changes.Item(Devices.EProperty.Value))
		For Each kvp In changes
			Try
				Select Case kvp.Key

					Case Devices.EProperty.Value
						' Do Nothing, done above.
					Case Devices.EProperty.FeaturePriorityList
						' Only an integer collection is accepted as a priority list.
						If TypeOf kvp.Value IsNot ICollection(Of Int32) Then
							Throw New ArgumentException($"Invalid type for property {Devices.EProperty.FeaturePriorityList}")
						End If
						' The new order must hold the same refs as the device's associated
						' features, so every feature ends up with a priority.
						If Not HomeSeerUtil.Util.Comparisons.IsEqual(
								  CType(dv.HSAssociatedDevices, ICollection),
								  CType(kvp.Value, ICollection)
						  ) Then
							If PluginDebug Then
								WriteMon(Logging.ELogType.Info, "Plugin",
								  $"UpdateDeviceByRef ({devRef}) - Feature Priority List does not match Associated Devices List. All elements in the Associated Devices list must also be in the Feature Priority List.")
							End If
							Throw New ArgumentException("Feature Priority List does not match Associated Devices List. All elements in the Associated Devices list must also be in the Feature Priority List.")
						End If
						Dim fpl As List(Of Integer) = New List(Of Integer)(CType(kvp.Value, ICollection(Of Int32)))
						Dim cnt = fpl.Count
						' Priorities are 1-based positions in the list. For example {12, 7, 30}
						' gives feature 12 priority 1, feature 7 priority 2 and feature 30
						' priority 3.
						For i As Integer = 1 To cnt
							Dim ft As Classes.DeviceClass
							Try
								ft = DirectCast(DeviceListSync.Item("K" & fpl(i - 1).ToString), Classes.DeviceClass)
								If ft IsNot Nothing Then
									ft.SetPropertyByType(Devices.EProperty.FeaturePriorityList, i)
								End If
								' Each feature carries its own priority, so each one is saved
								' separately; the device record is saved later.
								Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Save, ft, ft.HSRef)
							Catch e As Exception
								If PluginDebug Then
									WriteMon(Logging.ELogType.Info, "Plugin",
									  $"Error while updating device {devRef} property {kvp.Key} : No feature found with ref at index {i}")
								End If
							End Try
						Next

					Case Devices.EProperty.Relationship,
						Devices.EProperty.Location2,
						Devices.EProperty.InterfaceInfo
						dv.SetPropertyByType(kvp.Key, kvp.Value)
						' Only Relationship, Location2 and InterfaceInfo advance the last-change
						' time; other properties leave it unchanged.
						UpdateLastChange = True

					Case Else
						dv.SetPropertyByType(kvp.Key, kvp.Value)
				End Select
			Catch e As Exception
				WriteMon(Logging.ELogType.Error, "Plugin",
				   $"Error while updating device {devRef} property {kvp.Key} : {e.Message}")
				Continue For
			End Try

		Next

		If (UpdateLastChange) Then
			dv.HSLast_Change = Date.Now
		End If


		' Saved once after all changes, not once per property.
		Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Save, dv, dv.HSRef)

		Return Scheduler.Util.Devices.Converters.ToModernDevice(dv)
	End Function

	''' <summary>
	''' Updates  feature properties by the feature ref.
	''' </summary>
	''' <param name="featRef">The ref of the feature to update.</param>
	''' <param name="changes">The list of properties to update and their new value.</param>
	''' <returns>The feature object that was updated or null.</returns>
	Public Function UpdateFeatureByRef(featRef As Integer, changes As Dictionary(Of Devices.EProperty, Object)) As Devices.HsFeature Implements HomeSeer.PluginSdk.IHsController.UpdateFeatureByRef

		Dim dv As Classes.DeviceClass = Nothing
		Try
			dv = CType(DeviceListSync.Item("K" & featRef.ToString), Classes.DeviceClass)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then Return Nothing
		' Devices must go through UpdateDeviceByRef; this check runs before any change is made.
		If Not dv.HSRelationshipRaw = Enums.eRelationship.Feature Then Throw New Exception($"Ref {featRef} is a device.  Please use UpdateDeviceByRef()")

		Dim UpdateLastChange As Boolean = False
		' There is no per-property Try here, so the first failing property stops the loop. Earlier
		' changes stay on the in-memory object but are not saved.
		For Each kvp In changes
			dv.SetPropertyByType(kvp.Key, kvp.Value)

			' Only these three properties advance the last-change time, matching
			' UpdateDeviceByRef.
			If kvp.Key = Devices.EProperty.InterfaceInfo Or
			   kvp.Key = Devices.EProperty.Location2 Or
			   kvp.Key = Devices.EProperty.Relationship Then UpdateLastChange = True
		Next

		If (UpdateLastChange) Then
			dv.HSLast_Change = Date.Now
		End If


		Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Save, dv, dv.HSRef)

		Return Scheduler.Util.Devices.Converters.ToModernFeature(dv)
	End Function


	''' <summary>
	''' Updates a property on a device or feature by the reference.
	''' </summary>
	''' <param name="devOrFeatRef">The ref of the device or feature to update.</param>
	''' <param name="prop">The Enum property to update.</param>
	''' <param name="value">The value of type defined by <param name="EProperty"></param> to set the propery to.</param>
	Public Sub UpdatePropertyByRef(devOrFeatRef As Integer, prop As Devices.EProperty, value As Object) Implements HomeSeer.PluginSdk.IHsController.UpdatePropertyByRef

		Dim dv As Classes.DeviceClass = Nothing
		Try
			dv = CType(DeviceListSync.Item("K" & devOrFeatRef.ToString), Classes.DeviceClass)
		Catch ex As Exception
			dv = Nothing
		End Try

		If dv Is Nothing Then
			Return
		End If

		' The priority list is only spread across features when the target is a device. On a
		' feature the value goes through the generic setter below.
		If prop = Devices.EProperty.FeaturePriorityList And Util.Devices.Identification.IsDevice(dv) Then

			If TypeOf value IsNot ICollection(Of Int32) Then
				Throw New ArgumentException($"Invalid type for property {Devices.EProperty.FeaturePriorityList}")
			End If

			Dim fpl As List(Of Integer) = New List(Of Integer)(CType(value, ICollection(Of Int32)))
			If Not HomeSeerUtil.Util.Comparisons.IsEqual(
					CType(dv.HSAssociatedDevices, ICollection),
					CType(fpl, ICollection)
					) Then
				If PluginDebug Then
					WriteMon(Logging.ELogType.Info, "Plugin",
					  "Feature Priority List does not match Associated Devices List. All elements in the Associated Devices list must also be in the Feature Priority List.")
				End If
				Throw New ArgumentException("Feature Priority List does not match Associated Devices List. All elements in the Associated Devices list must also be in the Feature Priority List.")
			End If
			Dim cnt = fpl.Count
			For i As Integer = 1 To cnt
				Dim ft As Classes.DeviceClass
				Try
					ft = DirectCast(DeviceListSync.Item("K" & fpl(i - 1).ToString), Classes.DeviceClass)
					If ft IsNot Nothing Then
						ft.SetPropertyByType(Devices.EProperty.FeaturePriorityList, i)
					End If
					Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Save, ft, ft.HSRef)
				Catch e As Exception
					If PluginDebug Then
						WriteMon(Logging.ELogType.Info, "Plugin",
						  $"Error while updating device {devOrFeatRef} property {prop} : No feature found with ref at index {i}")
					End If
				End Try
			Next

		Else
			dv.SetPropertyByType(prop, value)

			' Same rule as the bulk updates: only these three properties change the last-change
			' time.
			If prop = Devices.EProperty.InterfaceInfo Or
				   prop = Devices.EProperty.Location2 Or
				   prop = Devices.EProperty.Relationship Then dv.HSLast_Change = Date.Now
		End If
		' This also runs after the priority branch, so the parent device is saved along with each
		' feature.
		SyvoNia.Global_Utils.SaveDevice(dv)

	End Sub

	Public Function UpdateFeatureValueByRef(ByVal devRef As Integer, ByVal value As Double) As Boolean Implements HomeSeer.PluginSdk.IHsController.UpdateFeatureValueByRef
		SyvoNia.Global_Utils.fDEBUG_PI_CALLS("Calling SetDeviceValue: Ref: " & devRef & " Value: " & value.ToString)
		' Refs below 1 return False without a lookup.
		If devRef < 1 Then
			' invalid device just return
			Return False
		End If

		Dim dv As Classes.DeviceClass = Nothing
		Try
			dv = CType(DeviceListSync.Item("K" & devRef.ToString), Classes.DeviceClass)
		Catch ex As Exception
			'ignore error
			dv = Nothing
		End Try

		If dv Is Nothing Then
			Return False 'not a device or invalid device ref
		End If

		SyvoNia.Global_Utils.SetDevValue(dv, value, True)

		' The new value is written to the configuration database before True is returned.
		Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Save, dv, dv.HSRef)
		Return True
	End Function
	Public Function UpdateFeatureValueStringByRef(ByVal devRef As Integer, ByVal value As String) As Boolean Implements HomeSeer.PluginSdk.IHsController.UpdateFeatureValueStringByRef
		SyvoNia.Global_Utils.fDEBUG_PI_CALLS("Calling SetDeviceString: Name: " & devRef.ToString & " String: " & value)

		Dim dv As Classes.DeviceClass = Nothing
		Try
			dv = CType(DeviceListSync.Item("K" & devRef.ToString), Classes.DeviceClass)

			If Not dv Is Nothing Then
				dv.NewDevString = value
				' The changed flag is set before the commit so the new string is picked up by this
				' commit.
				dv.ChangedValueORString = True
				' The status is committed immediately instead of waiting for a later pass, then
				' saved to the database.
				SyvoNia.Global_Utils.CommitDeviceStatusNow()
				Database_Utils.DoDBConfigItem(Classes.DBDoWhat.Save, dv, dv.HSRef)
				Return True
			End If
		Catch ex As Exception

		End Try


		Return False
	End Function
	''' <summary>
	''' This function sends a control command for the device or feature based on a new value (set state, on/off, cool, debug, etc.).  An example of using this would be for a prog control like the alarm panel
	''' which has a value of
	''' ALARM_DISARMED 0
	''' ARM_AWAY 1
	''' ARM_STAY 2
	''' ARM_TRIPPED 3
	''' These values are enumerated controls and those values would be used to send a control change to the alarm panel device.
	''' Only control values associated with control pairs can be sent.  In the example above, 3 is a "Status change" and would not have a control pair and would return False.
	''' </summary>
	''' <param name="devOrFeatRef">The ref of the device or feature</param>
	''' <param name="value">The new value</param>
	''' <returns>True if a control pair was found and the appropriate control message sent</returns>
	''' <remarks>This function sends a control command for the device or feature based on a new value (set state, on/off, cool, debug, etc.).  An example of using this would be for a prog control like the alarm panel
	''' which has a value of
	''' ALARM_DISARMED 0
	''' ARM_AWAY 1
	''' ARM_STAY 2
	''' ARM_TRIPPED 3
	''' These values are enumerated controls and those values would be used to send a control change to the alarm panel device.
	''' Only control values associated with control pairs can be sent.  In the example above, 3 is a "Status change" and would not have a control pair and would return False</remarks>
	Public Function SendControlForFeatureByValue(ByVal devOrFeatRef As Integer, ByVal value As Double) As Boolean Implements HomeSeer.PluginSdk.IHsController.SendControlForFeatureByValue
		Dim dv As Classes.DeviceClass = Nothing
		Try
			' A lookup that throws and one that returns Nothing are logged separately, so the log
			' shows which one happened.
			dv = CType(DeviceListSync.Item(String.Format("K{0}", devOrFeatRef)), Classes.DeviceClass)
		Catch ex As Exception
			WriteMon(Logging.ELogType.Error, "Plugin",
			         $"SendControlForFeatureByValue failed - no device or feature with a ref of {devOrFeatRef} - {ex.Message}")
			Return False
		End Try
		If dv Is Nothing Then
			WriteMon(Logging.ELogType.Error, "Plugin",
			  $"SendControlForFeatureByValue failed - no device or feature with a ref of {devOrFeatRef} - dv is Nothing")
			Return False

		End If
		Try


			' No control for this value raises an error, which the outer Catch logs and returns as
			' False.
			Dim CC As HomeSeerAPI.CAPI.CAPIControl = SyvoNia.Global_Utils.GetCCByValue(dv, value) 'GetCCByValue will raise an error if the control is not found

			Dim CPRet As CAPI.CAPIControlResponse
			' The debug call has its own Try, so a logging failure never blocks sending the
			' control.
			Try
				SyvoNia.Global_Utils.fDEBUG_PI_CALLS($"Calling CAPIControlHandler: Name: {CC.Ref} Label: {CC.Label}")
			Catch ex As Exception
				WriteMon(Logging.ELogType.Warning, "Plugin", $"Error during SendControlForFeatureByValue - Exception during fDEBUG_PI_CALLS for {devOrFeatRef} : {value} - {ex.Message}")
			End Try
			' Only a full success returns True; any other response, including partial ones,
			' returns False.
			CPRet = SyvoNia.CAPICode.CAPIControlHandler(CC)
			Return (CPRet = CAPI.CAPIControlResponse.All_Success)
		Catch ex As Exception
			WriteMon(Logging.ELogType.Warning, "Plugin", $"Error during SendControlForFeatureByValue - Exception during GetCCByValue or Base call for {devOrFeatRef} : {value} - {ex.Message}")
			Return False
		End Try
	End Function

	''' <summary>
	''' This function sends a control command for the device or feature based on a new value and string.  The string is used to populate a data variable for control.  An example of using the string
	''' might be a user selected scene name for device capable of displaying a scene.  The "scene" control would set the value of the device to the scene value and the string would be used to set
	''' the name of the scene.  The string would be set in the control field when this is called. Otherwise it reacts the same as a SendControDByValue call.
	''' </summary>
	''' <param name="devOrFeatRef"></param>
	''' <param name="controlValue"></param>
	''' <param name="controlString"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function SendControlForFeatureByString(ByVal devOrFeatRef As Integer, ByVal controlValue As Double, ByVal controlString As String) As Boolean Implements HomeSeer.PluginSdk.IHsController.SendControlForFeatureByString
		Dim dv As Classes.DeviceClass = Nothing
		Try
			dv = CType(DeviceListSync.Item(String.Format("K{0}", devOrFeatRef)), Classes.DeviceClass)
		Catch ex As Exception
			WriteMon(Logging.ELogType.Error, "Plugin",
					 $"SendControlForFeatureByString failed - no device or feature with a ref of {devOrFeatRef} - {ex.Message}")
			Return False
		End Try
		If dv Is Nothing Then
			WriteMon(Logging.ELogType.Error, "Plugin",
			  $"SendControlForFeatureByString failed - no device or feature with a ref of {devOrFeatRef} - dv is Nothing")
			Return False

		End If
		Try

			' No control for this value raises an error, which the outer Catch logs and returns as
			' False.
			Dim CC As HomeSeerAPI.CAPI.CAPIControl = SyvoNia.Global_Utils.GetCCByValue(dv, controlValue) 'GetCCByValue will raise an error if the control is not found
			' The string must be placed on the control before the handler runs, because the
			' handler reads it as the control's data.
			CC.ControlString = controlString
			Dim CPRet As CAPI.CAPIControlResponse
			Try
				SyvoNia.Global_Utils.fDEBUG_PI_CALLS($"Calling CAPIControlHandler: Name: {CC.Ref} Label: {CC.Label}")
			Catch ex As Exception
				WriteMon(Logging.ELogType.Info, "Plugin", $"Error during SendControlForFeatureByString - Exception during fDEBUG_PI_CALLS for {devOrFeatRef} : {controlValue} - {ex.Message}")
			End Try
			CPRet = SyvoNia.CAPICode.CAPIControlHandler(CC)
			Return (CPRet = CAPI.CAPIControlResponse.All_Success)
		Catch ex As Exception
			WriteMon(Logging.ELogType.Warning, "Plugin", $"Error during SendControlForFeatureByString - Exception during GetCCByValue or Base call for {devOrFeatRef} : {controlValue} - {ex.Message}")
			Return False
		End Try
	End Function

	''' <summary>
	''' Deletes a device based the ref. Also deletes their related features.
	''' </summary>
	''' <param name="devRef">The ref of the device to delete.</param>
	''' <returns>True on success, false otherwise.</returns>
	''' <exception cref="ArgumentException">Throws this exception if the ref provided is a feature.</exception>
	Public Function IHsController_DeleteDevice(devRef As Integer) As Boolean Implements HomeSeer.PluginSdk.IHsController.DeleteDevice
		Try
			Dim dv As Classes.DeviceClass = Nothing

			Try
				dv = CType(DeviceListSync.Item("K" & devRef.ToString), Classes.DeviceClass)
			Catch ex As Exception
				dv = Nothing
			End Try

			If dv Is Nothing Then
				Return False
			End If

			If Util.Devices.Identification.IsFeature(dv) Then
				' The outer Catch also catches this, so the caller gets False rather than the
				' exception.
				Throw New ArgumentException(String.Format("The devRef {0} is a feature and not a device. This can have unintended consequences. Please use IHsController.DeleteFeature()", devRef), "devRef")
			End If
			Dim fAry As Integer() = dv.HSAssociatedDevices
			Dim ft As Classes.DeviceClass
			' Features are removed before the device. If one fails, the features already removed
			' stay removed while the device and the rest remain. The outer Catch turns the wrapped
			' exception into False.
			For Each ftRef As String In fAry
				Try

					ft = CType(DeviceListSync.Item("K" & ftRef.ToString), Classes.DeviceClass)
					RemoveDeviceFromHomeSeer(ft)
				Catch ex As Exception
					Throw New Exception(String.Format("Error while trying to delete the features on the target device {0}. Last feature tried : {1}", devRef, ftRef), ex)
				End Try
			Next

			Try
				If RemoveDeviceFromHomeSeer(dv) Then
					Return True
				Else
					'device was not deleted
					Return False
				End If
			Catch ex As Exception
				Return False
			End Try
		Catch ex As Exception
			Return False
		End Try
	End Function


	''' <summary>
	''' Deletes a feature from a device based on the ref. This is done at the device level to make sure the device remains consistent.
	''' </summary>
	''' <param name="featRef">The ref of the feature to delete.</param>
	''' <returns>True on success, false otherwise.</returns>
	''' <remarks>Deleting the last feature on a device but not the device itself is not allowed and should be done using DeleteDevice() so that the device itself is also deleted at the same time.</remarks>
	Public Function DeleteFeature(featRef As Integer) As Boolean Implements HomeSeer.PluginSdk.IHsController.DeleteFeature
		Try
			Dim dv As Classes.DeviceClass = Nothing
			Try
				dv = CType(DeviceListSync.Item("K" & featRef.ToString), Classes.DeviceClass)
			Catch ex As Exception
				dv = Nothing
			End Try

			If dv Is Nothing Then
				Return False
			End If
			Try
				' A False return from the removal means the feature was not deleted, and it is
				' passed on as False.
				If RemoveDeviceFromHomeSeer(dv) Then
					Return True
				Else
					'device was not deleted
					Return False
				End If
			Catch ex As Exception
				Return False
			End Try

		Catch ex As Exception
			Return False
		End Try
	End Function

End Class
End Namespace
