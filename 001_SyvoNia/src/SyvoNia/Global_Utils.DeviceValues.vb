' Shared helper routines for a home-automation host: debug logging, device lookup by name or by
' "K"-prefixed reference in DeviceListSync, sunrise and sunset globals, config-file scraping, and
' reading or changing device values, invalid flags and status strings. Device changes either
' update the live fields quietly or stage them, flag the device as changed and call
' CommitDeviceStatusNow. A second family matches CAPI controls to a device by value, range, label
' or control use. SetDevValue uses GetCCByValue to push a new value to a linked device through the
' Exec queue. Between is the strict, order-independent range test that several of these matchers
' share.
#Region "Imports"
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Web
Imports System.Xml.XPath
Imports HomeSeerAPI
Imports Scheduler
Imports System.Text.RegularExpressions
Imports Scheduler.Classes
Imports HomeSeerAPI.clsJQuery
Imports HomeSeerAPI.CAPI
Imports HomeSeerAPI.DeviceClass
#End Region

Namespace SyvoNia
Partial Module Global_Utils

        ''' <summary>
        ''' Appends a timestamped line to one category log and then to a composite log under the
        ''' "Debug Logs" folder, creating that folder on first use. Logging is skipped when gDebug
        ''' is below 1 unless bForce is True.
        ''' </summary>
        Public Sub WriteDebugLog(ByVal txt As String, ByVal DebugType As Integer, Optional ByVal bForce As Boolean = False, Optional ByVal RAWFile As Boolean = False, Optional ByVal ThreadFile As Boolean = False, Optional ByVal ExecFile As Boolean = False, Optional ByVal COMMLog As Boolean = False)

            Dim strLogName As String = ""
            Dim strLogName2 As String = "\Debug_Composite.log"
            Dim tFilePath As String = ""

            ' With And, both comparisons are always evaluated, but the result is the same as a
            ' short-circuit test.
            If gDebug < 1 And bForce = False Then Exit Sub

            If Not (System.IO.Directory.Exists(FixPath(gExePath & "\Debug Logs"))) Then
                System.IO.Directory.CreateDirectory(FixPath(gExePath & "\Debug Logs"))
            End If
            tFilePath = gExePath & "\Debug Logs"

            ' DebugType is a bit mask, but only one category file is picked: the lowest listed bit
            ' wins. For example, 6 (2 Or 4) goes to the Events log, not Conditions. Masks with no
            ' listed bit, such as 32 or 64, go to the Other log.
            If (DebugType And 1) = 1 Then
                strLogName = "\Debug_Scripts.log"
            ElseIf (DebugType And 2) = 2 Then
                strLogName = "\Debug_Events.log"
            ElseIf (DebugType And 4) = 4 Then
                strLogName = "\Debug_Conditions.log"
            ElseIf (DebugType And 8) = 8 Then
                strLogName = "\Debug_StatusChange.log"
            ElseIf (DebugType And 16) = 16 Then
                strLogName = "\Debug_Trace.log"
            ElseIf (DebugType And 128) = 128 Then
                strLogName = "\Debug_Plug-Ins.log"
            ElseIf (DebugType And 256) = 256 Then
                strLogName = "\Debug_Database.log"
            ElseIf (DebugType And 512) = 512 Then
                strLogName = "\Debug_Server.log"
            ElseIf (DebugType And 1024) = 1024 Then
                strLogName = "\Debug_VR.log"
            Else
                strLogName = "\Debug_Other.log"
            End If

            ' Month and day are not zero-padded, and HH is the 24-hour clock.
            txt = Now.Year.ToString & "-" & Now.Month.ToString & "-" & Now.Day.ToString & "_" & Format(Now, "HH:mm:ss:ffff") & ": " & txt & vbCrLf

            ' Each write opens, appends and closes the file, so no handle stays open between
            ' calls.
            Try
                Dim writer As StreamWriter = File.AppendText(FixPath(tFilePath & strLogName))
                writer.Write(txt)
                writer.Close()
            Catch ex As Exception
                ' If the category file cannot be written, the sub leaves here and the composite
                ' log does not get this entry either.
                Exit Sub
            End Try


            ' Every logged line is also copied to the composite file, which gives one interleaved
            ' view across categories.
            Try
                Dim writer As StreamWriter = File.AppendText(FixPath(tFilePath & strLogName2))
                writer.Write(txt)
                writer.Close()
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Looks the event up by name through EventManager and returns whatever it gives back.
        ''' </summary>
        Public Function GetEventRef(ByVal Name As String) As EventClass
            GetEventRef = Nothing
            GetEventRef = EventManager.GetEvent(Name)
        End Function

        ''' <summary>
        ''' Returns the first device in enumeration order whose name, alone or combined with its
        ''' locations, equals loc_name after trimming, ignoring case. Nothing is returned for an
        ''' empty device list, a blank name, no match or an error.
        ''' </summary>
        Public Function GetDeviceRefUsingName(ByVal loc_name As String) As DeviceClass
            Dim dv As DeviceClass = Nothing

            If DeviceListSync.Count = 0 Or loc_name.Trim = "" Then Return Nothing

            Try
                Dim en As clsDeviceEnumeration = DV_Request(DeviceList_Request.All, "")
                While Not en.Finished
                    dv = en.GetNext
                    If dv Is Nothing Then
                        Continue While
                    End If

                    ' Null locations are replaced with empty strings on the device object itself,
                    ' so the concatenations below cannot fail on Nothing.
                    If dv.HSLocation Is Nothing Then dv.HSLocation = ""
                    If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""

                    If dv.HSName.Trim <> "" Then
                        ' Accepted forms for a device with HSLocation "Kitchen", HSLocation2
                        ' "Floor1" and HSName "Light": "Kitchen Light", "Floor1 Light", "Kitchen
                        ' Floor1 Light", "Floor1 Kitchen Light", the literal
                        ' "Kitchen\\Floor1//Light", or just "Light". The single-location forms
                        ' require that location to be non-blank.
                        If (((dv.HSLocation & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper) And (dv.HSLocation.Trim <> "")) Or _
                                            (((dv.HSLocation2 & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper) And (dv.HSLocation2.Trim <> "")) Or _
                                            ((dv.HSLocation & " " & dv.HSLocation2 & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper) Or _
                                            ((dv.HSLocation & "\\" & dv.HSLocation2 & "//" & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper) Or _
                                            ((dv.HSLocation2 & " " & dv.HSLocation & " " & dv.HSName).Trim.ToUpper = loc_name.Trim.ToUpper) Or _
                                            (dv.HSName.Trim.ToUpper = loc_name.Trim.ToUpper) Then
                            Return dv
                        End If
                    End If
                End While
            Catch ex As Exception
                ' Errors are reported through WriteMon and the search ends with Nothing.
                WriteMon("Error", "GetDeviceRef error, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try

            Return Nothing

        End Function


        ''' <summary>
        ''' Computes today's sunrise, sunset and solar noon with clsSunrise and stores them in
        ''' globals, both as DateTime values and as legacy strings without seconds.
        ''' </summary>
        Public Sub GetSunRiseSunSet()

            Dim cnt As Integer
            Dim DateString As String = ""
            Dim CharPos As Integer
            Dim thisYear As Integer
            Dim sr As clsSunrise
            Dim TimeZoneHours As Double
            Dim sTime As String

            Dim curZone As TimeZone = TimeZone.CurrentTimeZone
            Dim thisDate As Date = System.DateTime.Now
            thisYear = thisDate.Year
            Dim UTC_OffSet As TimeSpan

            ' The offset is taken for the current moment, so it already includes daylight saving
            ' if it is in effect.
            UTC_OffSet = curZone.GetUtcOffset(Now)

            Try
                Dim NewLongitude As String = ""
                NewLongitude = GetConfigSetting("HomeSeer", "Settings", "gLongitude", "71.03")

                sr = New clsSunrise

                fDEBUG_TRACE("Enter GetSunRiseSunSet")

                TimeZoneHours = UTC_OffSet.TotalHours

                If curZone.IsDaylightSavingTime(Now) Then
                    sr.DaySavings = True
                    gTimeZone = curZone.DaylightName
                    ' Removing the daylight hour gives the standard offset, and DaySavings tells
                    ' clsSunrise to add it back.
                    TimeZoneHours -= 1
                Else
                    sr.DaySavings = False
                    gTimeZone = curZone.StandardName
                End If

                ' The sign is flipped, so hours west of UTC become positive. Example: UTC-4 in
                ' daylight time gives -4, then -5 after the subtraction, then 5.
                TimeZoneHours *= -1
                gDaylightSavings = sr.DaySavings
                ' Latitude comes from a global, while longitude is read from config each call. Val
                ' turns a non-numeric setting into 0.
                sr.Latitude = Val(gLatitude.Trim)
                sr.Longitude = Val(NewLongitude.Trim)
                sr.TimeZone = TimeZoneHours

                sr.CalculateSun()

                gSunriseDt = sr.Sunrise
                gSunsetDt = sr.Sunset

                '*********** Write legacy global variables gSunrise, gSunset and gSolarNoon for compatibility with existing plugins
                DateString = FormatDateTime(gSunriseDt, DateFormat.LongTime)
                ' Drops the seconds field by finding the second colon and skipping it plus the two
                ' following characters. Example: "6:45:12 AM" has its second colon at position 5,
                ' so Left gives "6:45", Mid from position 8 gives " AM", and the result is "6:45
                ' AM".
                CharPos = InStr(DateString, ":")
                CharPos = InStr(CharPos + 1, DateString, ":")
                If CharPos <> 0 Then
                    DateString = Left(DateString, CharPos - 1) & Mid$(DateString, CharPos + 3)
                End If
                gSunrise = DateString

                DateString = FormatDateTime(gSunsetDt, DateFormat.LongTime)
                CharPos = InStr(DateString, ":")
                CharPos = InStr(CharPos + 1, DateString, ":")
                If CharPos <> 0 Then
                    DateString = Left(DateString, CharPos - 1) & Mid$(DateString, CharPos + 3)
                End If
                gSunset = DateString

                gSolarNoon = sr.SolarNoon
                ' Solar noon is rounded to the minute by DateTimeRound, with False passed as its
                ' third argument.
                gSolarNoon = DateTimeRound(gSolarNoon, DateInterval.Minute, False)

                fDEBUG_TRACE("Exit GetSunRiseSunSet")

            Catch ex As Exception
                ' A failure only logs a warning, so the globals may keep values from an earlier
                ' successful call.
                WriteMon("Warning", "Error calculating sunrise/sunset", "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End Sub
        ''' <summary>
        ''' Scans a text file for the first line that contains Value and has both an "=" and a later
        ''' "]". It returns the text between the first "=" and the next "]". Example: Value "gPort"
        ''' and the line "[gPort=8080]" give "8080". If no line qualifies, or reading fails, the
        ''' result is an empty string.
        ''' </summary>
        Public Function GetConfig(ByVal fname As String, ByVal Value As String)

            Dim ConfigLine As String = ""
            Dim CharPos As Integer
            Dim ReadValue As String = ""

            ' Any error, including a missing file, jumps to the cleanup label and returns whatever
            ' has been read so far.
            On Error GoTo GetConfigError

            Dim reader As StreamReader = File.OpenText(FixPath(fname))

            Do Until reader.EndOfStream
                ConfigLine = reader.ReadLine
                ' This is a plain substring test, so a key that is part of a longer key on an
                ' earlier line will match that line first.
                CharPos = InStr(1, ConfigLine, Value)
                If CharPos <> 0 Then
                    CharPos = InStr(1, ConfigLine, "=")
                    If CharPos <> 0 Then
                        ' likely to be the correct line
                        ConfigLine = Mid(ConfigLine, CharPos + 1)
                        CharPos = InStr(1, ConfigLine, "]")
                        If CharPos <> 0 Then
                            ' yup it is, so get the value
                            ReadValue = Mid(ConfigLine, 1, CharPos - 1)
                            Exit Do
                        End If
                    End If
                End If
            Loop

GetConfigError:
            On Error Resume Next
            reader.Close()
            Return ReadValue

        End Function

        ''' <summary>
        ''' Converts "h:mm" or plain "mm" text into total minutes. Example: "1:30" gives 1*60+30 =
        ''' 90.
        ''' </summary>
        Public Function ConvertToMinutes(ByVal tm As String) As Integer
            ' Get the match.
            On Error Resume Next

            Dim m As Match = Regex.Match(tm, "(?:(?<hours>\d*):)*(?<minutes>\d+)")

            If m.Success Then
                ' When there is no hours part, the group value is an empty string and
                ' Convert.ToInt32 throws. On Error Resume Next then leaves hours at 0, so "45"
                ' gives 45.
                Dim hours As Integer = Convert.ToInt32(m.Groups("hours").Value)
                Dim minutes As Integer = Convert.ToInt32(m.Groups("minutes").Value)
                Return hours * 60 + minutes
            Else
                Return 0
            End If

        End Function


        ''' <summary>
        ''' Returns the device's current value, or -1 when no device is stored under the "K" key for
        ''' that reference.
        ''' </summary>
        Public Function GetDeviceValue(ByVal ref As Integer) As Double
            Dim dv As DeviceClass = Nothing

            Try
                ' DeviceListSync is keyed by "K" followed by the reference number. A lookup that
                ' throws is treated the same as not found.
                dv = DeviceListSync.Item("K" & ref.ToString)
            Catch ex As Exception
                dv = Nothing
            End Try

            If dv Is Nothing Then Return -1

            Return dv.HSdevValue

        End Function

        ''' <summary>
        ''' Sets a device value by reference. Ref must be 1 or higher. With trigger_event, the value
        ''' is only staged and flagged as changed, then CommitDeviceStatusNow applies it; without
        ''' it, the live value is overwritten directly and nothing is committed.
        ''' </summary>
        Public Sub SetDevValue(ByVal Ref As Integer, ByVal Value As Double, ByVal trigger_event As Boolean)

            If Ref < 1 Then Exit Sub
            Dim dv As DeviceClass = Nothing

            Try
                dv = DeviceListSync.Item("K" & Ref.ToString)
            Catch ex As Exception
                dv = Nothing
            End Try

            If dv Is Nothing Then Exit Sub

            Try
                If trigger_event = True Then
                    dv.NewDevValue = Value
                    dv.ChangedValueORString = True
                Else
                    dv.NewDevValue = Value
                    dv.HSdevValue = Value 'avoid recursive hit of plugin(modified).
                End If
            Catch ex As Exception
            End Try

            If trigger_event = True Then
                CommitDeviceStatusNow()
            End If

        End Sub

        ''' <summary>
        ''' Same update as the reference overload, but it also forwards the value to a linked
        ''' device. The first CAPI control on the linked device that covers the value is queued to
        ''' the Exec worker, which is then signalled.
        ''' </summary>
        Public Sub SetDevValue(ByRef dv As DeviceClass, ByVal Value As Double, ByVal trigger_event As Boolean)

            If dv Is Nothing Then Exit Sub

            Try
                If trigger_event = True Then
                    dv.NewDevValue = Value
                    dv.ChangedValueORString = True
                Else
                    dv.NewDevValue = Value
                    dv.HSdevValue = Value 'avoid recursive hit of plugin(modified).
                End If

                ' The forward only happens when the linked device's current value differs, which
                ' stops two linked devices from re-sending the same value to each other.
                If dv.HSLinkedDevice <> 0 Then
                    Dim dv1 As DeviceClass = GetDeviceByRef(dv.HSLinkedDevice)
                    If dv1 IsNot Nothing Then
                        If dv1.HSdevValue <> Value Then
                            Dim cc As HomeSeerAPI.CAPI.CAPIControl = GetCCByValue(dv1, Value)

                            If cc IsNot Nothing Then
                                Dim lst As List(Of HomeSeerAPI.CAPI.CAPIControl) = New List(Of HomeSeerAPI.CAPI.CAPIControl)
                                lst.Add(cc)
                                ' The control goes on ExecQ as a one-item list, and AREV_EXEC_EV
                                ' is then set to wake the consumer. This order makes the item
                                ' present before the consumer wakes.
                                Exec.ExecQ.Enqueue(lst)
                                Exec.AREV_EXEC_EV.Set()
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

            If trigger_event = True Then
                CommitDeviceStatusNow()
            End If

        End Sub

        ''' <summary>
        ''' Finds the control on dv that covers value. Range controls are checked first with the
        ''' strict Between test, then controls whose ControlValue equals value exactly. Example:
        ''' with a range 1 to 99 and a plain control with value 0, 50 picks the range, 0 picks the
        ''' plain control, and 99 matches neither. An exception ends the function and returns
        ''' Nothing.
        ''' </summary>
        Public Function GetCCByValue(ByVal dv As DeviceClass, ByVal value As Double) As CAPI.CAPIControl

            Try
                If dv Is Nothing Then Return Nothing
                Dim controls As List(Of CAPIControl) = Nothing
                controls = CAPICode.CAPIGetAllControls(dv, False)

                If controls Is Nothing Then Return Nothing
                If controls.Count < 1 Then Return Nothing

                For Each Control In controls
                    If Control.Range IsNot Nothing Then
                        If Between(value, Control.Range.RangeStart, Control.Range.RangeEnd) Then
                            Return Control
                        End If
                    End If
                Next

                For Each Control In controls
                    If Control.ControlValue = value Then
                        Return Control
                    End If
                Next

                Return Nothing

            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Sets or clears the device's invalid-value flag by reference, using the same
        ''' staged-and-commit versus direct-write pattern as SetDevValue.
        ''' </summary>
        Public Sub SetDevInvalid(ByVal Ref As Integer, ByVal Invalid As Boolean, ByVal trigger_event As Boolean)

            If Ref < 1 Then Exit Sub
            Dim dv As DeviceClass = Nothing

            Try
                dv = DeviceListSync.Item("K" & Ref.ToString)
            Catch ex As Exception
                dv = Nothing
            End Try

            If dv Is Nothing Then Exit Sub

            Try
                If trigger_event = True Then
                    dv.NEW_InvalidValue = Invalid
                    dv.ChangedValueORString = True
                Else
                    dv.NEW_InvalidValue = Invalid
                    dv.InvalidValue = Invalid 'avoid recursive hit of plugin(modified).
                End If
            Catch ex As Exception
            End Try

            If trigger_event = True Then
                CommitDeviceStatusNow()
            End If

        End Sub

        ''' <summary>
        ''' Same as the reference overload of SetDevInvalid, but works on a device object that is
        ''' already resolved.
        ''' </summary>
        Public Sub SetDevInvalid(ByRef dv As DeviceClass, ByVal Invalid As Boolean, ByVal trigger_event As Boolean)
            If dv Is Nothing Then Exit Sub

            Try
                If trigger_event = True Then
                    dv.NEW_InvalidValue = Invalid
                    dv.ChangedValueORString = True
                Else
                    dv.NEW_InvalidValue = Invalid
                    dv.InvalidValue = Invalid 'avoid recursive hit of plugin(modified).
                End If
            Catch ex As Exception
            End Try

            If trigger_event = True Then
                CommitDeviceStatusNow()
            End If

        End Sub

        ''' <summary>
        ''' Returns only the device's own status string, with no fallback. Null or empty becomes "".
        ''' </summary>
        Public Function GetDeviceStringPure(ByRef dv As DeviceClass) As String
            Dim devStringpure As String = ""
            On Error Resume Next

            If dv Is Nothing Then Return ""

            devStringpure = dv.HSdevString

            If StringIsNullOrEmpty(devStringpure) Then
                Return ""
            End If

            Return devStringpure

        End Function

        ''' <summary>
        ''' Returns the device's status string. If it is empty, the text is built from the device's
        ''' value/status pairs using the current value, scale text and additional display data. The
        ''' result is "" when the device has no status pairs.
        ''' </summary>
        Public Function GetDeviceString(ByRef dv As DeviceClass) As String
            Dim devStringpure As String = ""
            On Error Resume Next

            If dv Is Nothing Then Return ""

            devStringpure = dv.HSdevString

            If StringIsNullOrEmpty(devStringpure) Then
                If dv.VSPairs.CountStatus < 1 Then Return ""
                devStringpure = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)
            End If

            Return devStringpure

        End Function

        ''' <summary>
        ''' Returns the time of the last change as text in the current culture's format. "Unknown"
        ''' is returned for a reference below 1, a device that cannot be found, or an unset
        ''' (default) date.
        ''' </summary>
        Public Function TimeLastChange(ByVal dvRef As Integer) As String

            If dvRef < 1 Then Return "Unknown"
            Dim dv As DeviceClass = Nothing

            Try
                dv = DeviceListSync.Item("K" & dvRef.ToString)
            Catch ex As Exception
                dv = Nothing
            End Try

            If dv Is Nothing Then Return "Unknown"
            If dv.HSLast_Change = Nothing Then Return "Unknown"

            Return dv.HSLast_Change.ToString

        End Function

        ''' <summary>
        ''' Same as the reference overload, for a device object the caller already holds.
        ''' </summary>
        Public Function TimeLastChange(ByRef dv As DeviceClass) As String

            If dv Is Nothing Then Return "Unknown"
            If dv.HSLast_Change = Nothing Then Return "Unknown"

            Return dv.HSLast_Change.ToString

        End Function

        ''' <summary>
        ''' Returns the first control, in list order, that matches value. A range control matches
        ''' when the value lies within its range, ends included; a plain control matches when its
        ''' ControlValue is numeric and equal. Unlike the other lookups here, the controls are
        ''' fetched with True as the second argument.
        ''' </summary>
        Public Function GetDeviceCAPIControlMatch(ByRef dv As DeviceClass, ByVal Value As Double) As CAPI.CAPIControl

            If dv Is Nothing Then Return Nothing

            Dim controls As List(Of CAPIControl) = CAPICode.CAPIGetAllControls(dv, True)
            If controls Is Nothing Then Return Nothing
            If controls.Count < 1 Then Return Nothing

            Dim Control As CAPIControl = Nothing
            Dim MatchControl As CAPIControl = Nothing
            Dim l_value As Double

            For Each Control In controls
                If Control Is Nothing Then Continue For
                If Control.Range IsNot Nothing Then
                    If Value >= Control.Range.RangeStart And Value <= Control.Range.RangeEnd Then
                        ' A matched range control is changed in place to carry the exact value and
                        ' a label built from the range's prefix and suffix. Example: prefix "Dim
                        ' ", value 40 and suffix "%" give "Dim 40%".
                        Control.ControlValue = Value
                        Control.Label = Control.Range.RangeStatusPrefix & Value & Control.Range.RangeStatusSuffix
                        MatchControl = Control
                        Exit For
                    End If
                Else
                    If IsNumeric(Control.ControlValue) Then
                        Try
                            l_value = CDbl(Control.ControlValue)
                            If l_value = Value Then
                                MatchControl = Control
                                Exit For
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next

            Return MatchControl

        End Function

        ''' <summary>
        ''' Finds a control by label, ignoring case and outer spaces, with up to four words joined
        ''' by spaces. Each extra word is appended and searched again, and a later match replaces an
        ''' earlier one. Example: "Set" and "Mode" first look for "Set" and then for "Set Mode". If
        ''' "Set Mode" is missing, the "Set" match is kept.
        ''' </summary>
        Public Function GetDeviceCAPIControlMatch(ByRef dv As DeviceClass, ByVal Label As String, Optional ByVal Label2 As String = "", Optional ByVal Label3 As String = "", Optional ByVal Label4 As String = "") As CAPI.CAPIControl

            Dim MatchControl As CAPIControl = Nothing

            If dv Is Nothing Then Return Nothing
            If StringIsNullOrEmpty(Label) Then Return Nothing

            Dim controls As List(Of CAPIControl) = CAPICode.CAPIGetAllControls(dv, False)
            If controls Is Nothing Then Return Nothing
            If controls.Count < 1 Then Return Nothing

            For Each Control In controls
                If Control Is Nothing Then Continue For
                If StringIsNullOrEmpty(Control.Label) Then Continue For

                If Control.Label.Trim.ToLower = Label.Trim.ToLower Then
                    MatchControl = Control
                    Exit For
                End If
            Next

            If Label2 <> "" Then
                Label = Label & " " & Label2
                For Each Control In controls
                    If Control Is Nothing Then Continue For
                    If StringIsNullOrEmpty(Control.Label) Then Continue For
                    If Control.Label.Trim.ToLower = Label.Trim.ToLower Then
                        MatchControl = Control
                        Exit For
                    End If
                Next
            End If

            If Label3 <> "" Then
                ' The label builds up across steps, so if Label2 is empty and Label3 is "X", the
                ' search here is for "Set X".
                Label = Label & " " & Label3
                For Each Control In controls
                    If Control Is Nothing Then Continue For
                    If StringIsNullOrEmpty(Control.Label) Then Continue For
                    If Control.Label.Trim.ToLower = Label.Trim.ToLower Then
                        MatchControl = Control
                        Exit For
                    End If
                Next
            End If

            If Label4 <> "" Then
                Label = Label & " " & Label4
                For Each Control In controls
                    If Control Is Nothing Then Continue For
                    If StringIsNullOrEmpty(Control.Label) Then Continue For
                    If Control.Label.Trim.ToLower = Label.Trim.ToLower Then
                        MatchControl = Control
                        Exit For
                    End If
                Next
            End If

            Return MatchControl

        End Function

        ''' <summary>
        ''' Prefers the first control whose ControlUse equals useType, skipping that search when
        ''' useType is Not_Specified. Otherwise it falls back to the first control whose label
        ''' equals alternateLabel, ignoring case. It returns Nothing if neither search matches.
        ''' </summary>
        Public Function GetDeviceCAPIControlMatchByUse(ByRef dv As DeviceClass, ByVal useType As ePairControlUse, ByVal alternateLabel As String) As CAPI.CAPIControl

            If dv Is Nothing Then Return Nothing

            Dim controls As List(Of CAPIControl) = CAPICode.CAPIGetAllControls(dv, False)
            If controls Is Nothing Then Return Nothing
            If controls.Count < 1 Then Return Nothing

            If useType <> ePairControlUse.Not_Specified Then
                For Each Control In controls
                    If Control Is Nothing Then Continue For
                    If (Control.ControlUse = useType) Then
                        Return Control
                    End If
                Next
            End If

            If (alternateLabel IsNot Nothing) And (alternateLabel <> "") Then
                For Each Control In controls
                    If Control Is Nothing Then Continue For
                    If StringIsNullOrEmpty(Control.Label) Then Continue For
                    If Control.Label.Trim.ToLower = alternateLabel.Trim.ToLower Then
                        Return Control
                    End If
                Next
            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Checks each control in turn: a _Dim control with exactly this value, or any range
        ''' control that strictly contains the value. If none matches, GetDeviceCAPIControlMatch is
        ''' tried, which includes the range ends. Example: range 1 to 99 and value 99 fail the first
        ''' pass but match in the fallback, which also rewrites that control's value and label.
        ''' </summary>
        Public Function GetDeviceCAPIControlDimMatch(ByRef dv As DeviceClass, ByVal value As Double) As CAPI.CAPIControl

            If dv Is Nothing Then Return Nothing

            Dim controls As List(Of CAPIControl) = CAPICode.CAPIGetAllControls(dv, False)
            If controls Is Nothing Then Return Nothing
            If controls.Count < 1 Then Return Nothing

            Dim cc As CAPIControl = Nothing

            For Each Control In controls
                If Control Is Nothing Then Continue For
                If (Control.ControlUse = ePairControlUse._Dim) And (Control.ControlValue = value) Then
                    Return Control
                Else
                    If Control.Range IsNot Nothing Then
                        If Between(value, Control.Range.RangeStart, Control.Range.RangeEnd) Then Return Control
                    End If
                End If
            Next

            cc = GetDeviceCAPIControlMatch(dv, value)

            If cc IsNot Nothing Then
                Return cc
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Strict test that value lies between the two bounds, which may be given in either order.
        ''' Both ends are excluded. Example: Between(5, 10, 0) is True, but Between(10, 0, 10) and
        ''' Between(3, 3, 3) are False.
        ''' </summary>
        Public Function Between(ByVal value As Double, ByVal comparer1 As Double, ByVal comparer2 As Double) As Boolean
            Dim ret As Boolean = False
            If (value > comparer1) And (value < comparer2) Then
                ret = True
            ElseIf value > comparer2 And value < comparer1 Then
                ret = True
            Else
                ret = False
            End If

            Return ret
        End Function

End Module
End Namespace
