Imports Scheduler.Classes
Imports HomeSeerAPI
Imports SyvoNia

Namespace Scheduler.VELBEVAN

	Partial Public Class HSTServer

		''' <summary>
		''' Handles status requests.  This is intended to be used as a quick way to obtain detailed information about a device so that HSTouch can present a more
		''' thorough detail about the device and contain some protection against changes in the mapped GS strings when new versions of drivers change in the base.
		''' The communication is 1-1, it is not designed to present a way to continue listening, the user must request info on this specific device.
		''' </summary>
		''' <param name="Command_Args"></param>
		Protected Sub DeviceCommand_CAPIHandleStatus(ByVal Command_Args As HSTServer.Command_Data)

			Try
				Command_Args.dataArray = Split(Command_Args.parms, "|")
			Catch ex As Exception
				Command_Args.dataArray = Nothing
			End Try
			If Not Command_Args.dataArray Is Nothing Then
				' At least three fields are required (ref|command|level), even for commands that
				' do not use the level.
				If UBound(Command_Args.dataArray) < 2 Then
					WriteMon("HSTouch Server Error", "(1) CAPIHandleStatus was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
					' Replies are framed as id|text followed by Chr(2) as terminator.
					Command_Args.sender.SendData(Command_Args.id & "|(1) CAPIHandleStatus was not provided with a complete set of parameters." & Chr(2))
					Exit Sub
				End If
			Else
				WriteMon("HSTouch Server Error", "(2) CAPIHandleStatus was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
				Command_Args.sender.SendData(Command_Args.id & "|(2) CAPIHandleStatus was not provided with a complete set of parameters." & Chr(2))
				Exit Sub
			End If
			' Val reads only a leading number, so non-numeric text gives 0 and is rejected below.
			Dim dvref As Integer = Val(Command_Args.dataArray(0).Trim)
			If dvref < 1 Then
				WriteMon("HSTouch Server Error", "(3) CAPIHandleStatus was passed an invalid device reference Command_Args.id.", "", 0, "HomeSeer", 0, True, 0, 0)
				Command_Args.sender.SendData(Command_Args.id & "|(3) CAPIHandleStatus was passed an invalid device reference Command_Args.id." & Chr(2))
				Exit Sub
			End If

			' the command to issue
			Command_Args.cmd = Command_Args.dataArray(1)
			If Command_Args.cmd Is Nothing Then Command_Args.cmd = ""
			If Command_Args.cmd.Trim = "" Then
				WriteMon("HSTouch Server Error", "(4) CAPIHandleStatus was passed an invalid command.", "", 0, "HomeSeer", 0, True, 0, 0)
				Command_Args.sender.SendData(Command_Args.id & "|(4) CAPIHandleStatus was passed an invalid command." & Chr(2))
				Exit Sub
			End If

			' vals used by 2,3
			Dim ScaledDimVal As Integer
			Try
				' A missing or non-numeric level becomes 0.
				ScaledDimVal = Val(Command_Args.dataArray(2).Trim)
			Catch ex As Exception
				ScaledDimVal = 0
			End Try

			Dim er As String

			er = ""
			Try
				' control only via values
				Dim ccobj As CAPI.CAPIControl = Nothing
				Dim ctrl As CAPI.CAPIControl
				Dim handled As Boolean = False
				Dim pairDone As Boolean = False
				Dim arrCC() As CAPI.CAPIControl

				arrCC = hsiface.CAPIGetControl(dvref)

				Call WriteDebug("CAPIHandleStatus, command:" & Command_Args.cmd.ToLower)
				' Commands are matched case-insensitively.
				Select Case Command_Args.cmd.ToLower
					Case "9000" ' 9000 is "status (GET)" for MS, but not implemented often by other plugins
						' we're going to scan HS uccs for the first on/off we find and send it
						' wont work as well for devices with dimmer and +\- controls etc

						Dim currval As Double = hsiface.DeviceValue(dvref)
						' try to find the "on" concomitant for this value, or better yet the one on the current page of the browser if present,
						' and if not the one ending with "_on"
						' first look for unambiguous i.e. "_OFF" which is the pair
						For Each ctrl In arrCC
							If ctrl Is Nothing Then Continue For
							' Only the first control matching the current value is considered,
							' because of the Exit For below. Its opposite is sent, which makes
							' 9000 act as a toggle. Pairing by ControlUse is tried first; label
							' text is used only when that sends nothing.
							If ctrl.ControlValue = currval Then
								' see if these are two pair or disjoint items, we'ver already got the "current" one, so if it's Control or Dispaly do the pair
								If ctrl.ControlUse = ePairControlUse._On Or ctrl.ControlUse = ePairControlUse._Dim Then
									For Each xx As CAPI.CAPIControl In arrCC
										If xx IsNot Nothing AndAlso xx.ControlUse = ePairControlUse._Off Then
											If hsiface.CAPIControlHandler(xx) = CAPI.CAPIControlResponse.ACCEPTED Then
											Else
												WriteMon("Warning", "HSTouch was not able to control device with reference number " & dvref.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
											End If
											pairDone = True
											Exit For
										End If
									Next
								ElseIf ctrl.ControlUse = ePairControlUse._Off Then
									For Each xx As CAPI.CAPIControl In arrCC
										If xx IsNot Nothing AndAlso xx.ControlUse = ePairControlUse._On Then
											If hsiface.CAPIControlHandler(xx) = CAPI.CAPIControlResponse.ACCEPTED Then
											Else
												WriteMon("Warning", "HSTouch was not able to control device with reference number " & dvref.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
											End If
											pairDone = True
											Exit For
										End If
									Next
								End If
								' didn't click anything, just click the opposite of the current one, and hope to the "right" one (the one which doesnt do anything
								If pairDone = False Then
									' Label matching is case-insensitive but must be exactly "on"
									' or "off"; other labels send nothing.
									If ctrl.Label.ToLower = "on" Then
										' look for the verbose off
										For Each xx As CAPI.CAPIControl In arrCC
											If xx IsNot Nothing AndAlso xx.Label.ToLower = "off" Then
												If hsiface.CAPIControlHandler(xx) = CAPI.CAPIControlResponse.ACCEPTED Then
												Else
													WriteMon("Warning", "HSTouch was not able to control device with reference number " & dvref.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
												End If
												Exit For
											End If
										Next
									ElseIf ctrl.Label.ToLower = "off" Then
										' look for the verbose on
										For Each xx As CAPI.CAPIControl In arrCC
											If xx IsNot Nothing AndAlso xx.Label.ToLower = "on" Then
												If hsiface.CAPIControlHandler(xx) = CAPI.CAPIControlResponse.ACCEPTED Then
												Else
													WriteMon("Warning", "HSTouch was not able to control device with reference number " & dvref.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
												End If
												Exit For
											End If
										Next
									End If
								End If
								Exit For
							End If
						Next

					' The level arrives as 0..100 and is clamped to the device's own min/max only
					' when no dim control exists.
					Case "dimab" ' dimamount is actually a scalar (0..100) NOT dimval
						Dim minval As Integer = GetMinDimValue(dvref)
						Dim maxval As Integer = GetMaxDimValue(dvref)
						ccobj = GetTheOneIWant(dvref, ePairControlUse._Dim, ScaledDimVal)
						If ccobj Is Nothing Then	' DIM not found -- BUT DIMAMOUNT will yield properly scaled results EVEN for binaries (theoretically)
							' constrain to allowable values stick it in and cross fingers
							If ScaledDimVal > maxval Then ScaledDimVal = maxval
							If ScaledDimVal < minval Then ScaledDimVal = minval
							ccobj = GetTheOneIWant(dvref, ScaledDimVal)
							If hsiface.CAPIControlHandler(ccobj) = CAPI.CAPIControlResponse.ACCEPTED Then
							Else
								WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvref.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
							End If
							handled = True
						Else
							' found a DIM, but check for limits
							If ccobj.ControlValue <= minval Then
								ccobj = GetTheOneIWant(dvref, ePairControlUse._Off, ScaledDimVal)
							ElseIf ccobj.ControlValue >= maxval Then
								ccobj = GetTheOneIWant(dvref, ePairControlUse._On, ScaledDimVal)
							End If
							If hsiface.CAPIControlHandler(ccobj) = CAPI.CAPIControlResponse.ACCEPTED Then
							Else
								WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvref.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
							End If
							handled = True
						End If
					Case "on"
						If Not arrCC Is Nothing Then
							' try to find an ON
							For Each ccobj In arrCC
								If ccobj Is Nothing Then Continue For
								If ccobj.ControlUse = ePairControlUse._On Then
									handled = True
									If hsiface.CAPIControlHandler(ccobj) = CAPI.CAPIControlResponse.ACCEPTED Then
									Else
										WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvref.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
									End If
									Exit For
								End If
							Next
							If Not handled Then             ' didn't find a Control_On, but maybe it does dimming
								' just turn it on
								Dim maxDimvalue As Integer = GetMaxDimValue(dvref)
								ccobj = GetTheOneIWant(dvref, maxDimvalue)
								If ccobj IsNot Nothing Then
									handled = True
									If hsiface.CAPIControlHandler(ccobj) = CAPI.CAPIControlResponse.ACCEPTED Then
									Else
										WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvref.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
									End If
								End If
							End If
						End If
					Case "off"
						If Not arrCC Is Nothing Then
							For Each ccobj In arrCC
								If ccobj Is Nothing Then Continue For
								If ccobj.ControlUse = ePairControlUse._Off Then
									handled = True
									If hsiface.CAPIControlHandler(ccobj) = CAPI.CAPIControlResponse.ACCEPTED Then
									Else
										WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvref.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
									End If
									Exit For
								End If
							Next
						End If
						If Not handled Then             ' need to find the dimval
							Dim minDimvalue As Integer = GetMinDimValue(dvref)
							ccobj = GetTheOneIWant(dvref, minDimvalue)
							If ccobj IsNot Nothing Then
								handled = True
								If hsiface.CAPIControlHandler(ccobj) = CAPI.CAPIControlResponse.ACCEPTED Then
								Else
									WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvref.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
								End If
							End If
						End If
					Case "toggleonoff"
						' toggle anything
						' let's find the current value
						Dim ival As Integer
						ival = hsiface.DeviceValue(dvref)
						Call WriteDebug("Current value & " & ival.ToString)
						' has it's flaws
						ccobj = GetTheOneIWant(dvref, ival)
						If Not ccobj Is Nothing Then
							Call WriteDebug("found ccobj for dimval, controluse:" & ccobj.ControlUse.ToString)
							' if this one is "ON" then find the OFF command and issue it:
							If ccobj.ControlUse = ePairControlUse._On Or ccobj.ControlUse = ePairControlUse._Dim Then
								' dim 
								ccobj = GetTheOneIWant(dvref, ePairControlUse._Off, ival)
								Call WriteDebug("got ccobj for _On or _Dim")
							ElseIf ccobj.ControlUse = ePairControlUse._Off Then
								ccobj = GetTheOneIWant(dvref, ePairControlUse._On, ival)
								Call WriteDebug("got ccobj for _Off")
							End If
							If ccobj IsNot Nothing Then
								If hsiface.CAPIControlHandler(ccobj) = CAPI.CAPIControlResponse.ACCEPTED Then
								Else
									WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvref.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
								End If
							End If
						End If
						' Always marked handled, even when no control matched, so a toggle never
						' reaches the numeric fallback below.
						handled = True

				End Select
				If Not handled Then
					If Not arrCC Is Nothing Then
						For Each ctrl In arrCC
							If ctrl Is Nothing Then Continue For
							' Fallback when no case above marked the command handled: the command
							' itself is read as a control value. The first control whose inclusive
							' range contains it, or whose ControlValue equals it, is sent. A
							' non-integer command throws here on the first non-empty control and
							' comes back as reply (5).
							Dim ival As Integer = Convert.ToInt32(Command_Args.cmd)
							If Not ctrl.Range Is Nothing Then
								If ival >= ctrl.Range.RangeStart And ival <= ctrl.Range.RangeEnd Then
									handled = True
									If hsiface.CAPIControlHandler(ctrl) = CAPI.CAPIControlResponse.ACCEPTED Then
									Else
										WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvref.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
									End If
									Exit For
								End If
							Else
								If ctrl.ControlValue = ival Then
									handled = True
									If hsiface.CAPIControlHandler(ctrl) = CAPI.CAPIControlResponse.ACCEPTED Then
									Else
										WriteMon("HSTouch Server", "Error, could not control device with ref number " & dvref.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
									End If
									Exit For
								End If
							End If
						Next
					End If
				End If
			Catch ex As Exception
				er = ex.Message
			End Try

			If er Is Nothing Then er = ""
			If er.Trim <> "" Then
				WriteMon("HSTouch Server Error", "(5) CAPIHandleStatus failed with reason: " & er, "", 0, "HomeSeer", 0, True, 0, 0)
				Command_Args.sender.SendData(Command_Args.id & "|(5) CAPIHandleStatus failed with reason: " & er & Chr(2))
				Exit Sub
			End If

			' Only the success reply is suppressed; error replies above are still sent.
			If Command_Args.cmd_type.Trim.ToUpper = "COMMAND_NOACK" Then
				Exit Sub
			End If

			ReplySuccess(Command_Args)

		End Sub

		''' <summary>
		''' Given dvref, and value, if theres a Control Value with that value that "ON", this seems silly
		''' </summary>
		''' <param name="dvref"></param>
		''' <param name="Value"></param>
		''' <returns></returns>
		Private Function GetTheOneIWant(ByVal dvref As Integer, ByVal Value As Double) As CAPI.CAPIControl
			Dim arrCC() As CAPI.CAPIControl = Nothing
			arrCC = hsiface.CAPIGetControl(dvref)

			' The first control in array order wins. Ranges are inclusive at both ends, so 1..99
			' matches both 1 and 99. Unranged controls need an exact value match.
			For Each ctrl As CAPI.CAPIControl In arrCC
				If ctrl Is Nothing Then Continue For
				If ctrl.Range IsNot Nothing Then
					If Value >= ctrl.Range.RangeStart And Value <= ctrl.Range.RangeEnd Then
						ctrl.ControlValue = Value
						Return ctrl
					End If
				Else
					If ctrl.ControlValue = Value Then
						Return ctrl
					End If
				End If
			Next

			Return Nothing
		End Function

		''' <summary>
		''' Given dvref, find the ControlPair with the value (Possibly being dimmed) 
		''' or the first Control
		''' </summary>
		''' <param name="dvref"></param>
		''' <param name="Which"></param>
		''' <param name="DimValue"></param>
		''' <returns></returns>
		Private Function GetTheOneIWant(ByVal dvref As Integer, ByVal Which As ePairControlUse, Optional ByVal DimValue As Double = 0) As CAPI.CAPIControl
			Dim arrCC() As CAPI.CAPIControl = Nothing
			arrCC = hsiface.CAPIGetControl(dvref)

			' first look for the disjoints
			For Each ctrl As CAPI.CAPIControl In arrCC
				If ctrl Is Nothing Then Continue For
				If ctrl.ControlUse = Which Then
					If Which = ePairControlUse._Dim Then
						' this is a dimmer with possibly ranged values and we just want to give em whatever.
						ctrl.ControlValue = DimValue
						Return ctrl
					End If
					Return ctrl
				End If
			Next

			Return Nothing

		End Function

		Private Function GetMinDimValue(ByVal dvref As Integer) As Integer
			Dim arrCC() As CAPI.CAPIControl = Nothing
			Dim minval_dimmer As Integer = 999999999
			Dim minval_binary As Integer = minval_dimmer
			arrCC = hsiface.CAPIGetControl(dvref)
			Dim isDimmer As Boolean

			' first look for the disjoints
			For Each ctrl As CAPI.CAPIControl In arrCC
				If ctrl Is Nothing Then Continue For
				' Dim controls take precedence: when any exist, binary values are ignored. With no
				' controls at all, the sentinel 999999999 is returned. Only ControlValue is
				' examined, never ranges.
				If ctrl.ControlUse = ePairControlUse._Dim Then
					isDimmer = True
					If ctrl.ControlValue < minval_dimmer Then
						minval_dimmer = ctrl.ControlValue
					End If
				Else
					If ctrl.ControlValue < minval_binary Then
						minval_binary = ctrl.ControlValue
					End If
				End If
			Next

			If isDimmer Then Return minval_dimmer
			Return minval_binary

		End Function

		Private Function GetMaxDimValue(ByVal dvref As Integer) As Integer
			Dim arrCC() As CAPI.CAPIControl = Nothing
			Dim maxval_dimmer As Integer = 0
			Dim maxval_binary As Integer = 0
			arrCC = hsiface.CAPIGetControl(dvref)
			Dim isDimmer As Boolean

			' first look for the disjoints
			For Each ctrl As CAPI.CAPIControl In arrCC
				If ctrl Is Nothing Then Continue For
				If ctrl.ControlUse = ePairControlUse._Dim Then
					isDimmer = True
					' A ranged dim control sets the maximum to its RangeEnd; a range of 1..99
					' gives 99. With no controls the result is 0.
					If Not ctrl.Range Is Nothing Then
						maxval_dimmer = Convert.ToInt32(ctrl.Range.RangeEnd)
					Else
						If ctrl.ControlValue > maxval_dimmer Then
							maxval_dimmer = ctrl.ControlValue
						End If
					End If
				Else
					If ctrl.ControlValue > maxval_binary Then
						maxval_binary = ctrl.ControlValue
					End If
				End If
			Next

			If isDimmer Then Return maxval_dimmer
			Return maxval_binary

		End Function

		Protected Sub EnergyCommand_GetGraph(ByVal Command_Args As HSTServer.Command_Data)

			Dim Dev_ID As Integer
			Dim Graph_Type As String = ""
			Dim Start As Integer
			Dim Duration As Integer
			Dim options As String = ""
			Try
				Command_Args.dataArray = Split(Command_Args.parms, "|")
			Catch ex As Exception
				Command_Args.dataArray = Nothing
			End Try

			' All five fields must be present, and the first four must be integers. Anything else,
			' including a failed split, sends an empty payload, which is the id followed by "|"
			' and Chr(2).
			Try
				Dev_ID = Convert.ToInt32(Command_Args.dataArray(0))
				' Parsed as an integer only to validate it; it is stored and passed on as text.
				Graph_Type = Convert.ToInt32(Command_Args.dataArray(1))
				Start = Convert.ToInt32(Command_Args.dataArray(2))
				Duration = Convert.ToInt32(Command_Args.dataArray(3))
				options = Command_Args.dataArray(4)
			Catch ex As Exception
				Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
				WriteDebug("Exception building energy graph: " & ex.Message)
				Exit Sub
			End Try

			Try

				Using image As System.Drawing.Image = hsiface.Energy_GetGraph(Dev_ID, Graph_Type, Start, Duration, options)

				If image IsNot Nothing Then
					Dim xConverter As New System.Drawing.ImageConverter
					Dim xImageAsByteArray As Byte() = DirectCast(xConverter.ConvertTo(image, GetType(Byte())), Byte())
					' Base64 keeps the image bytes inside the text frame, and Chr(2) is never a
					' base64 character, so the terminator stays unambiguous.
					Dim sImageAsString As String = Convert.ToBase64String(xImageAsByteArray)

					Command_Args.sender.SendData(Command_Args.id & "|" & sImageAsString & Chr(2))
				Else
					Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
				End If
				End Using

			Catch ex As Exception
				Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))

			End Try

		End Sub

		Protected Sub EnergyCommand_GetGraphTypes(ByVal Command_Args As HSTServer.Command_Data)

			Dim sb As New Text.StringBuilder


			Try

				Dim sl As SortedList(Of Integer, String) = hsiface.Energy_GetGraphDataIDs

				If sl IsNot Nothing AndAlso sl.Count > 0 Then

					For Each pair As KeyValuePair(Of Integer, String) In sl

						' Each entry ends with Chr(6), including the last one. Keys 1 and 2 with
						' values "Day" and "Week" give "1" & Chr(3) & "Day" & Chr(6) & "2" &
						' Chr(3) & "Week" & Chr(6). An empty or missing list replies with only the
						' id and "|".
						sb.Append(pair.Key.ToString & Chr(3) & pair.Value & Chr(6))
					Next

				End If

			Catch ex As Exception
				Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
				WriteDebug("Exception building energy graph references: " & ex.Message)
				Exit Sub
			End Try

			Command_Args.sender.SendData(Command_Args.id & "|" & sb.ToString & Chr(2))

		End Sub

		Protected Sub EnergyCommand_GetAvailableEnergyDevices(ByVal Command_Args As HSTServer.Command_Data)

			Dim sb As New Text.StringBuilder


			Try

				Dim sl As SortedList(Of Integer, String) = hsiface.Energy_GetEnergyRefs(True)

				If sl IsNot Nothing AndAlso sl.Count > 0 Then

					For Each pair As KeyValuePair(Of Integer, String) In sl

						' Same framing as the graph types list: key Chr(3) name, each entry
						' followed by Chr(6).
						sb.Append(pair.Key.ToString & Chr(3) & pair.Value & Chr(6))
					Next

				End If

			Catch ex As Exception
				Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
				WriteDebug("Exception building available energy devices references: " & ex.Message)
				Exit Sub
			End Try

			Command_Args.sender.SendData(Command_Args.id & "|" & sb.ToString & Chr(2))

		End Sub

		Protected Sub EnergyCommand_GetAll(ByVal Command_Args As HSTServer.Command_Data)

			Dim sb As New Text.StringBuilder

			Dim domenum As clsDeviceEnumeration = GetDeviceEnumerator(Command_Args.sender.user)
			If domenum Is Nothing Then
				WriteMon("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.", "", 0, "HomeSeer", 0, True, 0, 0)
				' No reply is sent in this case, only a log entry.
				Exit Sub
			End If

			Try
				Dim agrp() As DeviceClass = domenum.LocalCopy
				Dim dv As DeviceClass
				Dim typ As DeviceTypeInfo_m.DeviceTypeInfo

				For Each dv In agrp

					typ = dv.DeviceType_Get(Nothing)
					' if the device is an energy child device, get its root, iterate over the root's children
					' and add up their values and put em in the string.  Don't bother with the make-believe
					' "kilowatt" device , we'll add that ourselves and do the counting

					If typ.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Energy AndAlso dv.Relationship(Nothing) = Enums.eRelationship.Child Then
						Dim childDev As DeviceClass = Nothing
						Try
							' The first associated device of the energy child is used as the root
							' whose children are summed. If the lookup fails, the device is
							' skipped silently.
							childDev = GetDeviceByRefLocal(dv.AssociatedDevices(Nothing)(0))

						Catch ex As Exception

						End Try
						If childDev IsNot Nothing Then
							Select Case typ.Device_Type
								Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Watts
									' Records are separated by Chr(6) only between entries,
									' without a trailing one. Fields are joined by Chr(3) in the
									' order type code, ref, name, location, location2, total.
									If sb.Length > 0 Then sb.Append(Chr(6))
									sb.Append(Convert.ToInt32(DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Watts).ToString() & Chr(3) & _
													   childDev.Ref(Nothing).ToString & Chr(3) & _
													   childDev.Name(Nothing) & Chr(3) & _
													   childDev.Location(Nothing) & Chr(3) & _
													   childDev.Location2(Nothing) & Chr(3) & _
														 EnergyGetTotalValueForRoot(childDev, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Watts).ToString)

								Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Volts
									If sb.Length > 0 Then sb.Append(Chr(6))

									sb.Append(Convert.ToInt32(DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Volts).ToString & Chr(3) & _
													   childDev.Ref(Nothing).ToString & Chr(3) & _
													   childDev.Name(Nothing) & Chr(3) & _
													   childDev.Location(Nothing) & Chr(3) & _
													   childDev.Location2(Nothing) & Chr(3) & _
														 EnergyGetTotalValueForRoot(childDev, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Volts).ToString)

								Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.KWH
									If sb.Length > 0 Then sb.Append(Chr(6))
									sb.Append(Convert.ToInt32(DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.KWH).ToString & Chr(3) & _
													   childDev.Ref(Nothing).ToString & Chr(3) & _
													   childDev.Name(Nothing) & Chr(3) & _
													   childDev.Location(Nothing) & Chr(3) & _
													   childDev.Location2(Nothing) & Chr(3) & _
														 EnergyGetTotalValueForRoot(childDev, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.KWH).ToString)

								Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Amps
									If sb.Length > 0 Then sb.Append(Chr(6))
									sb.Append(Convert.ToInt32(DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Amps).ToString & Chr(3) & _
													   childDev.Ref(Nothing).ToString & Chr(3) & _
													   childDev.Name(Nothing) & Chr(3) & _
													   childDev.Location(Nothing) & Chr(3) & _
													   childDev.Location2(Nothing) & Chr(3) & _
														 EnergyGetTotalValueForRoot(childDev, DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Amps).ToString)
							End Select
						End If
					End If

				Next

			Catch ex As Exception
				Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
				WriteDebug("Exception building energy information: " & ex.Message)
				Exit Sub
			End Try

			Command_Args.sender.SendData(Command_Args.id & "|" & sb.ToString & Chr(2))

		End Sub

		Private Function EnergyGetTotalValueForRoot(ByVal dvroot As DeviceClass, ByVal api As DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy) As Double
			Dim tot As Double = 0
			If dvroot Is Nothing Then Return tot
			If dvroot.AssociatedDevices(Nothing) Is Nothing Then Return tot

			For x As Integer = 0 To dvroot.AssociatedDevices(Nothing).Length - 1
				Dim dv As DeviceClass = GetDeviceByRefLocal(dvroot.AssociatedDevices(Nothing)(x))

				If dv Is Nothing Then Continue For
				Dim typ As DeviceTypeInfo_m.DeviceTypeInfo = dv.DeviceType_Get(Nothing)
				' Only associated devices of the requested energy type are summed. Unresolvable
				' refs are skipped.
				If typ.Device_Type = api Then
					tot += hsiface.DeviceValueEx(dv.Ref(Nothing))
				End If
			Next

			' Non-KWH totals are rounded to whole units using Math.Round's default to-even rule;
			' KWH keeps its fraction. Watts of 120.4 and 35.3 give 156, while 2.5 would give 2.
			If api <> DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.KWH Then
				Return Math.Round(tot, 0)
			End If
			Return tot
		End Function

	End Class

End Namespace
