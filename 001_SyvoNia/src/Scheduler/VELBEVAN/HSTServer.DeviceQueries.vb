' Answers device queries from HSTouch clients by reading a request from Command_Args, querying
' hsiface for devices, CAPI status or CAPI controls, and sending one delimited text reply back
' through the sender. Every reply sent is framed as the request id, a "|", the payload and a
' trailing Chr(2). Inside payloads Chr(3) separates fields and Chr(6) separates records or
' controls, while status records end in Chr(4) and per-device control blocks end in Chr(7). The
' bulk handlers walk the LocalCopy of an enumeration fetched for the sender's user, and the list
' and status handlers skip devices with the HIDDEN flag or misc bit 2097152 set. Command_Args
' doubles as scratch state, holding the current device in dv and the reply in sRet.
Imports System.Text
Imports HomeSeerAPI
Imports HSCF
Imports Scheduler.Classes
Imports SyvoNia
Imports System.Web 'for decoding - HttpUtility.HtmlDecode(dv.Status)

Namespace Scheduler.VELBEVAN
	Partial Public Class HSTServer

		''' <summary>
		''' Builds one record per visible device with fields in this order: "1", name, location,
		''' location2, ref, "A", "1", can-dim, "0", value, type string, interface, API, type,
		''' subtype, relationship, associated refs, last change, categories. The whole list goes out
		''' as a single message.
		''' </summary>
		Protected Sub DeviceCommand_GetAllDevices(Command_Args As Command_Data)
			Dim data = New StringBuilder

			Try
				WriteDebug("Got data from " & Command_Args.sender.Name & " : " & Command_Args.data)
				' When no enumerator comes back, the failure is logged and the method returns
				' without sending any reply.
				Dim [ENUM] As clsDeviceEnumeration = GetDeviceEnumerator(Command_Args.sender.user)
				If [ENUM] Is Nothing Then
					WriteMon("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.", "", 0, "HomeSeer", 0, True, 0, 0)
					Exit Sub
				End If

				For Each dv As Scheduler.Classes.DeviceClass In [ENUM].LocalCopy
					Command_Args.dv = dv
					Dim DoThis As Boolean = True
					' Either flag excludes the device; Or evaluates both checks.
					If (Command_Args.dv.MISC_Check(Nothing, Enums.dvMISC.HIDDEN)) Or (Command_Args.dv.MISC_Check(Nothing, CType(2097152, Enums.dvMISC))) Then DoThis = False
					If DoThis Then
						If Command_Args.dv Is Nothing Then Continue For
						' The separator goes only before the second and later records, so the
						' payload never starts with Chr(6).
						If data.Length > 0 Then data.Append(Chr(6))
						data.Append("1" & Chr(3))
						data.Append(Command_Args.dv.Name(Nothing) & Chr(3))
						data.Append(Command_Args.dv.Location(Nothing) & Chr(3))
						data.Append(Command_Args.dv.Location2(Nothing) & Chr(3))
						data.Append(Command_Args.dv.Ref(Nothing).ToString & Chr(3))
						data.Append("A" & Chr(3))
						data.Append("1" & Chr(3))
						data.Append(Command_Args.dv.Can_Dim(Nothing).ToString & Chr(3))
						data.Append("0" & Chr(3))
						Dim DV_VAL As Double
						Try
							' If the value lookup throws, 0 is sent instead, so one bad device
							' does not abort the whole list.
							DV_VAL = hsiface.DeviceValueEx(Command_Args.dv.Ref(Nothing))
						Catch EX As Exception
							DV_VAL = 0
						End Try
						data.Append(DV_VAL.ToString & Chr(3))
						' Root devices whose type API is Thermostat get the fixed label "Z-Wave
						' Thermostat" in place of their type string.
						If Command_Args.dv.Relationship(Nothing) = Enums.eRelationship.Parent_Root And
						  Command_Args.dv.DeviceType_Get(Nothing).Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat Then ' Z-Wave control panel devices get a more user-friendly indication that they are part of the Z-Wave thermostat.
							data.Append("Z-Wave Thermostat" & Chr(3))
						Else
							data.Append(Command_Args.dv.Device_Type_String(Nothing) & Chr(3))
						End If
						data.Append(Command_Args.dv.Interface(Nothing) & Chr(3))
						data.Append(((CType(Command_Args.dv.DeviceType_Get(Nothing).Device_API, Integer))).ToString() & Chr(3))
						data.Append(((CType(Command_Args.dv.DeviceType_Get(Nothing).Device_Type, Integer))).ToString() & Chr(3))
						data.Append(((CType(Command_Args.dv.DeviceType_Get(Nothing).Device_SubType, Integer))).ToString() & Chr(3))
						Dim assoc As String = ""
						' Associated refs are comma-joined, e.g. {12, 15} gives "12,15"; a Nothing
						' or empty array leaves the field "".
						Dim assocDevs() As Integer = Command_Args.dv.AssociatedDevices(Nothing)
						If assocDevs IsNot Nothing Then
							If assocDevs.Length > 0 Then
								For X As Integer = 0 To assocDevs.Length - 1
									If assoc = "" Then
									Else
										assoc &= ","
									End If
									assoc &= assocDevs(X).ToString
								Next
							End If
						End If
						' Relationship is written before the association list, matching the
						' client's field order.
						data.Append(((CType(Command_Args.dv.Relationship(Nothing), Integer))).ToString() & Chr(3)) ' Relation
						data.Append(assoc & Chr(3)) ' Associated Devices
						data.Append(FormatDate(Command_Args.dv.Last_Change(Nothing), True))
						data.Append(Chr(3))
						'include cat info
						Try
							' Categories are the last, comma-joined field. A Nothing result
							' becomes a one-element array holding "", so Join yields "". If the
							' lookup throws, the field is left empty and the record stays closed
							' by the preceding Chr(3).
							Dim l_cats() As String = gCategories.GetCategoriesForDevice(Command_Args.dv.HSRef)
							If l_cats Is Nothing Then ReDim l_cats(0) : l_cats(0) = "" ' to fix null ref bug
							Dim ret As String = String.Join(",", l_cats)

							data.Append(ret)
						Catch
						End Try
					End If
				Next

				Command_Args.sender.SendData(Command_Args.id & "|" & data.ToString() & Chr(2))
			Catch ex As Exception
				' On failure the client still gets a framed reply carrying its id and an empty
				' payload.
				Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
				WriteDebug("Exception in GetAllDevices: " & ex.Message)
				WriteMon("HSTouch Server", "Error getting devices, do you have more than one device added to HomeSeer?", "", 0, "HomeSeer", 0, True, 0, 0)
			End Try
		End Sub

		''' <summary>
		''' Val parses leading digits of parms as the ref, so "42abc" gives 42 and non-numeric text
		''' gives 0. The reply is the decoded status, Chr(3) and the image file, or "NOTHING" when
		''' the lookup throws or returns Nothing.
		''' </summary>
		Protected Sub DeviceCommand_GetDeviceCAPIStatus(Command_Args As Command_Data)
			Dim statusP As CAPI.CAPIStatus
			Try
				statusP = CType(hsiface.CAPIGetStatus(CInt(Val(Command_Args.parms.Trim))), CAPI.CAPIStatus)
			Catch ex As Exception
				statusP = Nothing
			End Try

			If statusP IsNot Nothing Then
				' The status may contain HTML entities, and they are decoded before sending, e.g.
				' "&amp;" becomes "&".
				Command_Args.sRet = HttpUtility.HtmlDecode(statusP.Status) & Chr(3) & statusP.ImageFile
			Else
				Command_Args.sRet = "NOTHING"
			End If
			Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
		End Sub

		''' <summary>
		''' Emits ref, decoded status and image path for each visible device. Every record ends in
		''' Chr(4), so a non-empty payload has a trailing Chr(4). Devices whose status lookup throws
		''' or returns Nothing are left out.
		''' </summary>
		Protected Sub DeviceCommand_GetDeviceCAPIStatusAll(Command_Args As Command_Data)
			Dim data_string As New StringBuilder

			Try
				WriteDebug("Got data from " & Command_Args.sender.Name & " : " & Command_Args.data)
				Dim [ENUM] As clsDeviceEnumeration = GetDeviceEnumerator(Command_Args.sender.user)
				If [ENUM] Is Nothing Then
					WriteMon("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.", "", 0, "HomeSeer", 0, True, 0, 0)
					Exit Sub
				End If

				For Each dv As Scheduler.Classes.DeviceClass In [ENUM].LocalCopy
					If dv.MISC_Check(Nothing, Enums.dvMISC.HIDDEN) Or dv.MISC_Check(Nothing, CType(2097152, Enums.dvMISC)) Then
					Else
						Dim ref As Integer
						Dim statusP As CAPI.CAPIStatus
						Try
							ref = dv.Ref(Nothing)
							statusP = CType(hsiface.CAPIGetStatus(ref), CAPI.CAPIStatus)
						Catch ex As Exception
							statusP = Nothing
							Continue For
						End Try
						If statusP Is Nothing Then Continue For

						Dim retImage As String = statusP.ImageFile
						If retImage IsNot Nothing Then
							' Local image paths are checked on disk. "images/a.gif" becomes
							' "/images/a.gif" and is looked up as gExePath & "\html\images\a.gif".
							' If that file is missing, the device's own image is used, or else the
							' default custom.gif. Anything containing "http", in any case, is sent
							' unchanged.
							If Not retImage.StartsWith("/") Then retImage = "/" & retImage
							If Not retImage.ToLower.Contains("http") Then
								Dim tmp As String = gExePath & "\html" & retImage
								tmp = FixPath(tmp.Replace("/", "\"))
								If IO.File.Exists(tmp) Then
								Else ' doesn't exist
									If dv.Image(Nothing) <> "" Then
										retImage = dv.Image(Nothing)
									Else
										retImage = "/images/HomeSeer/status/custom.gif"
									End If
								End If
							End If
						Else
							' A Nothing image path goes straight to the default image.
							retImage = "/images/HomeSeer/status/custom.gif"
						End If

						data_string.Append(ref.ToString() & Chr(3) & HttpUtility.HtmlDecode(statusP.Status) & Chr(3) & retImage)
						data_string.Append(Chr(4))


					End If
				Next
				Command_Args.sRet = data_string.ToString()
				Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

			Catch ex As Exception
				' In this path the exception is only logged, and no reply is sent.
				WriteMon("HSTouch Server Error", "Exception in GetAllDevices: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			End Try

		End Sub

		''' <summary>
		''' Convert.ToInt32 throws on non-numeric parms; the catch turns that into a "NOTHING"
		''' reply. Clients flagged IsVer3_1 get CAPIGetControlEx with True. Each control has seven
		''' fields: label (or a single space), "1" for no range or "2" for a range, value, type,
		''' use, range start and range end. The range fields are 0 and 0 when there is no range.
		''' </summary>
		Protected Sub DeviceCommand_GetDeviceControl(Command_Args As Command_Data)
			Dim [cobj]() As CAPI.CAPIControl

			Try
				If Command_Args.sender.IsVer3_1 = True Then
					[cobj] = hsiface.CAPIGetControlEx(Convert.ToInt32(Command_Args.parms.Trim), True)
				Else
					[cobj] = hsiface.CAPIGetControl(Convert.ToInt32(Command_Args.parms.Trim))
				End If
			Catch ex As Exception
				[cobj] = Nothing
			End Try
			If [cobj] IsNot Nothing Then
				Dim ccstr As String
				Command_Args.sRet = ""

				Try
					Dim ret_val_count As Integer = 0
					ccstr = ""
					For Each CC As CAPI.CAPIControl In [cobj]
						If CC IsNot Nothing Then
							' The separator is decided on the trimmed text, so Chr(6) goes only
							' between controls.
							If ccstr.Trim <> "" Then
								ccstr &= Chr(6)
							End If
							If CC.Label IsNot Nothing Then
								ccstr &= CC.Label & Chr(3)
								' Controls count as on/off when their label is "on" or "off" in
								' any case, or when their use is _On or _Off. With two or more,
								' such as "On" and "Off", a synthetic "Toggle On/Off" button with
								' value 9000 is appended. That entry has five fields and no range
								' fields.
								If (CC.Label.ToLower = "off") Or (CC.Label.ToLower = "on") Or (CC.ControlUse = ePairControlUse._On) Or (CC.ControlUse = ePairControlUse._Off) Then ret_val_count += 1
							Else
								ccstr &= " " & Chr(3)
							End If
							If CC.Range Is Nothing Then
								ccstr &= "1" & Chr(3)
							Else
								ccstr &= "2" & Chr(3)
							End If
							ccstr &= CC.ControlValue.ToString & Chr(3)
							ccstr &= CInt(CC.ControlType).ToString() & Chr(3)
							ccstr &= CInt(CC.ControlUse).ToString() & Chr(3)
							If CC.Range IsNot Nothing Then
								Dim cr As CAPI.CAPIControl.clsValueRange = CC.Range
								ccstr &= cr.RangeStart.ToString & Chr(3)
								ccstr &= cr.RangeEnd.ToString & Chr(3)
							Else
								ccstr &= "0" & Chr(3)
								ccstr &= "0" & Chr(3)
							End If
						End If

					Next
					If ret_val_count >= 2 Then
						ccstr &= Chr(6)
						ccstr &= "Toggle On/Off" & Chr(3)
						ccstr &= "1" & Chr(3)
						ccstr &= "9000" & Chr(3)
						ccstr &= CInt(Enums.CAPIControlType.Button).ToString & Chr(3)
						ccstr &= CInt(ePairControlUse.Not_Specified).ToString & Chr(3)

					End If
					Command_Args.sRet &= ccstr
				Catch ex As Exception
					' A failure anywhere in the loop replaces the whole reply with this error
					' text.
					Command_Args.sRet = "ERROR IN CCobj LOOP"
					WriteMon("HSTouch Server Error", "Exception in CCobj loop of GETDEVICECONTROL, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
				End Try
			Else
				Command_Args.sRet = "NOTHING"
			End If

			Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
		End Sub

		' New idea 8-4-11
		Protected Sub DeviceCommand_GetDeviceControlAllNew(Command_Args As Command_Data)

			' Covers every device in the enumeration, without the hidden filter, and always calls
			' CAPIGetControl whatever the client version. Each block is the ref followed by
			' Chr(6)-prefixed controls: label, "2", value, an empty field and use. Each block ends
			' in Chr(7). Devices whose lookup throws or returns Nothing add nothing, and a missing
			' enumerator means no reply is sent.
			Dim data As StringBuilder = New StringBuilder
			Dim DataAll As StringBuilder = New StringBuilder

			Dim [ENUM] As clsDeviceEnumeration = GetDeviceEnumerator(Command_Args.sender.user)
			Dim ref As Integer
			If [ENUM] Is Nothing Then
				WriteMon("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.", "", 0, "HomeSeer", 0, True, 0, 0)
				Exit Sub
			End If

			Command_Args.sRet = ""

			For Each dv As Scheduler.Classes.DeviceClass In [ENUM].LocalCopy
				Dim num_cont As Integer
				If dv IsNot Nothing Then ref = dv.Ref(Nothing)
				Dim CobjAll() As CAPI.CAPIControl
				Try
					CobjAll = hsiface.CAPIGetControl(ref)
				Catch ex As Exception
					CobjAll = Nothing
				End Try
				num_cont = 0
				If CobjAll IsNot Nothing Then
					Try
						' The one builder is reused for every device, so it is cleared before each
						' device's block.
						data.Length = 0
						data.Append(ref.ToString)
						For Each CC As CAPI.CAPIControl In CobjAll
							If CC IsNot Nothing Then
								data.Append(Chr(6))
								If CC.Label IsNot Nothing Then
									data.Append(CC.Label & Chr(3))
									If (CC.Label.ToLower = "off") Or (CC.Label.ToLower = "on") Or (CC.ControlUse = ePairControlUse._On) Or (CC.ControlUse = ePairControlUse._Off) Then num_cont += 1
								Else
									data.Append(" " & Chr(3))
								End If
								data.Append("2" & Chr(3)) 'they are all button controls right now
								data.Append(CC.ControlValue.ToString & Chr(3))
								data.Append(Chr(3))
								data.Append(CInt(CC.ControlUse).ToString)
								data.Append(Chr(3)) ' close this item's string
							End If
						Next
						' In this layout the toggle entry carries "2", value 9000 and an empty
						' field, but no use field.
						If num_cont >= 2 Then
							data.Append(Chr(6)) 'separate pairs from discrete
							data.Append("Toggle On/Off" & Chr(3))
							data.Append("2" & Chr(3))
							data.Append("9000" & Chr(3))
							data.Append(Chr(3))
						End If
						DataAll.Append(data.ToString)
						DataAll.Append(Chr(7))
						data.Length = 0
					Catch ex As Exception
						' The failing device's partial block is never appended, because DataAll
						' only receives complete blocks.
						Command_Args.sRet = "ERROR IN CCobj LOOP"
						WriteMon("HSTouch Server Error", "Exception in CCobj loop of GETDEVICECONTROL, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
					End Try
				End If
			Next
			Command_Args.sRet = DataAll.ToString

			Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

		End Sub

		''' <summary>
		''' Uses the same seven-field control layout as DeviceCommand_GetDeviceControl, with
		''' CAPIGetControlEx for IsVer3_1 clients. Each block starts with the device ref and ends in
		''' Chr(7).
		''' </summary>
		Protected Sub DeviceCommand_GetDeviceControlAll(Command_Args As Command_Data)

			Dim dstr As String = ""
			Dim DataAll As New StringBuilder

			Dim [ENUM] As clsDeviceEnumeration = GetDeviceEnumerator(Command_Args.sender.user)
			Dim ref As Integer
			If [ENUM] Is Nothing Then
				WriteMon("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.", "", 0, "HomeSeer", 0, True, 0, 0)
				Exit Sub
			End If

			Command_Args.sRet = ""

			For Each dv As Scheduler.Classes.DeviceClass In [ENUM].LocalCopy
				Dim num_cont As Integer
				If dv IsNot Nothing Then ref = dv.Ref(Nothing)
				Dim CobjAll() As CAPI.CAPIControl
				Try
					If Command_Args.sender.IsVer3_1 = True Then
						CobjAll = hsiface.CAPIGetControlEx(ref, True)
					Else
						CobjAll = hsiface.CAPIGetControl(ref)
					End If

				Catch ex As Exception
					CobjAll = Nothing
				End Try
				num_cont = 0
				If CobjAll IsNot Nothing Then
					Try
						dstr = ref.ToString
						For Each CC As CAPI.CAPIControl In CobjAll
							If CC IsNot Nothing Then
								' dstr already holds the ref, so every control, the first
								' included, is preceded by Chr(6) to separate it from the ref.
								If dstr <> "" Then dstr = dstr & Chr(6)
								If CC.Label IsNot Nothing Then
									' Removes Chr(2) and Chr(0) from labels, because Chr(2) marks
									' the end of a reply. The stripped label is written back onto
									' the control object itself.
									CC.Label = CC.Label.Replace(Convert.ToChar(2), "")
									CC.Label = CC.Label.Replace(Convert.ToChar(0), "")
									dstr = dstr & CC.Label & Chr(3)
									If (CC.Label.ToLower = "off") Or (CC.Label.ToLower = "on") Or (CC.ControlUse = ePairControlUse._On) Or (CC.ControlUse = ePairControlUse._Off) Then num_cont += 1
								Else
									dstr = dstr & " " & Chr(3)
								End If
								If CC.Range Is Nothing Then
									dstr = dstr & "1" & Chr(3)
								Else
									dstr = dstr & "2" & Chr(3)
								End If
								dstr = dstr & CC.ControlValue.ToString & Chr(3)
								dstr = dstr & CInt(CC.ControlType).ToString & Chr(3)
								dstr = dstr & CInt(CC.ControlUse).ToString & Chr(3)
								If CC.Range IsNot Nothing Then
									Dim cr As CAPI.CAPIControl.clsValueRange = CC.Range
									dstr = dstr & cr.RangeStart.ToString & Chr(3)
									dstr = dstr & cr.RangeEnd.ToString & Chr(3)
								Else
									dstr = dstr & "0" & Chr(3)
									dstr = dstr & "0" & Chr(3)
								End If
							End If
						Next
						If num_cont >= 2 Then
							dstr = dstr & Chr(6)
							dstr = dstr & "Toggle On/Off" & Chr(3)
							dstr = dstr & "1" & Chr(3)
							dstr = dstr & "9000" & Chr(3)
							dstr = dstr & CInt(Enums.CAPIControlType.Button).ToString & Chr(3)
							dstr = dstr & CInt(ePairControlUse.Not_Specified).ToString & Chr(3)
						End If
						DataAll.Append(dstr)
						DataAll.Append(Chr(7))
						' Cleared so the next device starts a fresh block.
						dstr = ""
					Catch ex As Exception
						Command_Args.sRet = "ERROR IN CCobj LOOP"
						WriteMon("HSTouch Server Error", "Exception in CCobj loop of GETDEVICECONTROL, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
					End Try
				End If
			Next
			Command_Args.sRet = DataAll.ToString

			Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
		End Sub

		''' <summary>
		''' Sends a single-device record with the same first twelve fields as
		''' DeviceCommand_GetAllDevices, then last change. It has no thermostat label, API, type,
		''' relationship, association or category fields. An unknown ref or a failed lookup still
		''' sends a framed reply with an empty payload. An exception outside the lookup is only
		''' logged, and nothing is sent.
		''' </summary>
		Protected Sub DeviceCommand_GetDeviceInfo(Command_Args As Command_Data)
			Try
				Command_Args.dv = Nothing
				Try
					Command_Args.dv = CType(hsiface.GetDeviceByRef(CInt(Val(Command_Args.parms.Trim))), DeviceClass)

				Catch ex As Exception
					Command_Args.dv = Nothing
				End Try
				Command_Args.sRet = ""
				If Command_Args.dv IsNot Nothing Then
					Command_Args.sRet &= "1" & Chr(3)
					Command_Args.sRet &= Command_Args.dv.Name(Nothing) & Chr(3)
					Command_Args.sRet &= Command_Args.dv.Location(Nothing) & Chr(3)
					Command_Args.sRet &= Command_Args.dv.Location2(Nothing) & Chr(3)
					Command_Args.sRet &= Command_Args.dv.Ref(Nothing).ToString & Chr(3)
					Command_Args.sRet &= "A" & Chr(3)
					Command_Args.sRet &= "1" & Chr(3)
					Command_Args.sRet &= Command_Args.dv.Can_Dim(Nothing).ToString & Chr(3)
					Command_Args.sRet &= "0" & Chr(3)
					Dim DV_VAL As Double
					Try
						DV_VAL = hsiface.DeviceValueEx(Command_Args.dv.Ref(Nothing))
					Catch EX As Exception
						DV_VAL = 0
					End Try
					Command_Args.sRet &= DV_VAL.ToString & Chr(3)
					Command_Args.sRet &= Command_Args.dv.Device_Type_String(Nothing) & Chr(3)
					Command_Args.sRet &= Command_Args.dv.Interface(Nothing) & Chr(3)
					Command_Args.sRet &= FormatDate(Command_Args.dv.Last_Change(Nothing), True)
				End If
				Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
			Catch ex As Exception
				WriteMon("HSTouch Server Error", "Exception in GetDeviceInfo: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			End Try
		End Sub

	End Class
End Namespace
