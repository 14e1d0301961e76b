' Collects string, date and small numeric helpers: it maps device command enum values to and from
' display text, splits and scans delimited strings, strips HTML, builds a cookie meta tag and a
' select drop-down, formats dates and elapsed intervals, and runs delays that keep the UI message
' loop running. Most functions stand alone, but a few form chains. ConvertToSecs parses through
' MidString, FixQuotes uses FindReplace, GetSystemUpTime formats through FormatInterval, and
' Device_Commmand_Code searches by calling Device_Command_String on each enum value.
' DateToStringHSFormat and DateFromStringHSFormat are a round-trip pair over one six-field
' hyphenated text.
Imports System.Globalization
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports System.Text
Imports System.Threading
Imports System.Web

Namespace SyvoNia
Partial Module Global_Utils


	''' <summary>
	''' Reverse lookup of Device_Command_String: compares trimmed, lower-cased text against the
	''' display string of each enum value and returns the first match as its integer value, or -1
	''' for empty or unmatched input; "nocmd" in any case is accepted as "No Cmd".
	''' </summary>
	Public Function Device_Commmand_Code(Cmd As String) As Integer
		If StringIsNullOrEmpty(Cmd) Then Return -1
		If Cmd.Trim.ToLower = "nocmd" Then Cmd = "No Cmd"
		For Each dc As DEVICE_COMMAND In [Enum].GetValues(GetType(DEVICE_COMMAND))
			Dim cString = Device_Command_String(dc)
			If cString.Trim.ToLower = Cmd.Trim.ToLower Then Return dc
		Next
		Return -1
	End Function

	''' <summary>
	''' Returns the display text for a command; values not listed in the Select return "", which
	''' Device_Commmand_Code can never match against non-empty input.
	''' </summary>
	Public Function Device_Command_String(dc As DEVICE_COMMAND) As String

		Dim ret As String = ""
		Select Case dc
			Case DEVICE_COMMAND.Any_Command
				ret = "Any Command"
			Case DEVICE_COMMAND.No_Cmd
				ret = "No Cmd"
			Case DEVICE_COMMAND.Other
				ret = "Any Command"
			Case DEVICE_COMMAND.Status_Off
				ret = "Status Off"
			Case DEVICE_COMMAND.Status_On
				ret = "Status On"
			Case DEVICE_COMMAND.set_level
				ret = "Dim"
			Case DEVICE_COMMAND.press_off
				ret = "Off"
			Case DEVICE_COMMAND.press_on
				ret = "On"
			Case DEVICE_COMMAND.value_decrement
				ret = "Value Decrement"
			Case DEVICE_COMMAND.value_increment
				ret = "Value Increment"
			Case DEVICE_COMMAND.set_value
				ret = "Value Set"
		End Select

		Return ret

	End Function

	''' <summary>
	''' Creates or overwrites the file at FixPath(fname) with the whole byte array; any failure is
	''' logged through WriteMon and not rethrown, so callers cannot tell whether the write happened.
	''' </summary>
	Public Sub SaveToFileBinary(ByVal fname As String, ByRef data() As Byte)
		Try
			Using fs As System.IO.FileStream = System.IO.File.Create(FixPath(fname))
				fs.Write(data, 0, data.Length)
				fs.Close()
			End Using
		Catch ex As Exception
			WriteMon("Error", "Error in SaveToFileBinary: " & ex.Message)
		End Try
	End Sub

	Public Function GetSysPath() As String

	End Function

	Public Function GetWinFont() As String

	End Function

	''' <summary>
	''' Returns the 1-based index-th field of st split by sep, e.g. ("a:b:c", 2, ":") gives "b" and
	''' ("a:b:c", 3, ":") gives "c"; an index beyond the last field, or below 1, yields "".
	''' </summary>
	Public Function MidString(ByVal st As String, index As Integer, sep As String) As String

		Dim tst As String
		Dim j As Integer
		Dim k As Integer
		Dim l As Integer
		Dim tstring As String
		tstring = ""

		On Error Resume Next

		l = 1
		k = 1

		Do While (True)

			' l is the start of the current field and k its number; when no further separator
			' exists, the rest of the string is the last field.
			j = InStr(l, st, sep)

			If j Then

				If k = index Then
					tst = Mid(st, l, j - l)
					MidString = tst
					Exit Do
				End If

				k = k + 1
				' Skips the whole separator, so multi-character separators work.
				l = j + Len(sep)

			Else 'last part, thus end here

				If k = index Then
					tst = Mid(st, l)
					tstring = tst
				Else
					tstring = ""
				End If
				MidString = tstring
				Exit Do

			End If

		Loop

	End Function

	'FixQuotes
	'==========================================================================================
	'==========================================================================================
	Public Function FixQuotes(st As String)
		Dim lp As Integer

		Do While (1 = 1)
			lp = 1
			' Repeats until no double quote remains, so every one ends up as &quot;.
			lp = InStr(lp, st, """")
			If (lp = 0) Then Exit Do

			' FindReplace is expected to replace all occurrences, so the loop normally ends after
			' one pass.
			st = FindReplace(st, """", "&quot;")

		Loop

		FixQuotes = st

	End Function

	'FindLine
	'==========================================================================================
	'==========================================================================================
	Public Function FindLine(st As String, lnum As Integer) As String
		' Walks st line by line on vbLf with a 1-based line number; a preceding vbCr stays at the
		' end of the returned line for CRLF text.
		Dim lp As Integer
		Dim lnc As Integer
		Dim ri2 As Integer

		lp = 1
		lnc = 1
		Do While (1 = 1)

			If lnc = lnum Then ' we found the line

				ri2 = InStr(lp, st, vbLf)

				If ri2 >= lp Then ' we found a line feed
					FindLine = Mid(st, lp, ri2 - lp)
				Else
					FindLine = Mid(st, lp)
				End If
				Exit Function

			End If

			' If lnum is beyond the last line (or below 1), the search runs out of line feeds and
			' the whole input string is returned instead of "".
			lp = InStr(lp, st, vbLf)
			If lp = 0 Then ' no line feed found
				FindLine = st
				Exit Function
			End If
			lnc = lnc + 1
			lp = lp + 1

		Loop

	End Function

	''' <summary>
	''' Parses "h:m:s" into seconds through MidString, e.g. "01:02:03" gives 3600 + 120 + 3 = 3723;
	''' a missing part reads as Val("") = 0, so "5:30" is taken as 5 hours 30 minutes = 19800, not
	''' minutes and seconds.
	''' </summary>
	Public Function ConvertToSecs(sec_str As String) As Integer
		Dim i As Integer
		Dim tsrc As String
		tsrc = ""
		On Error Resume Next

		tsrc = MidString(sec_str, 1, ":")
		' These zero assignments are overwritten by the final assignment and do not end the
		' function.
		If tsrc = "" Then
			ConvertToSecs = 0
		End If

		i = Val(tsrc) * 3600
		tsrc = MidString(sec_str, 2, ":")
		If tsrc = "" Then
			ConvertToSecs = 0
		End If
		i = i + Val(tsrc) * 60
		tsrc = MidString(sec_str, 3, ":")
		If tsrc = "" Then
			ConvertToSecs = 0
		End If
		i = i + Val(tsrc)
		ConvertToSecs = i
	End Function

	'ExtractTag
	'======================================================================================
	'This function searches for a tag and extracts it from the string
	'======================================================================================
	Public Function ExtractTag(tagstr As String) As String
		Dim begin_i As Integer
		Dim end_i As Integer

		' Returns the first '<' through the next '>' inclusive, e.g. "ab<b>c" gives "<b>"; an
		' unclosed '<' gives "".
		begin_i = InStr(1, tagstr, "<")
		If begin_i <> 0 Then
			end_i = InStr(begin_i, tagstr, ">")
			If end_i <> 0 Then ExtractTag = Mid(tagstr, begin_i, end_i - begin_i + 1) Else ExtractTag = ""
		Else
			ExtractTag = ""
		End If

	End Function

	'StripHTML()
	'==================================================================================
	'Purpose: Removes HTML tags and &nbsp; from a string.
	Public Function StripHTML(ByRef retbuf As String, _
			   Optional ByVal LeaveVBCrLF As Boolean = False _
		) As String

		' A null or empty input returns "" and not Nothing; on a regex exception the input is
		' returned unchanged after logging.
		If StringIsNullOrEmpty(retbuf) Then Return ""

		Dim rbuf As String = ""
		Try
			' Removes any bracketed run that contains no other bracket. &nbsp; is deleted, not
			' turned into a space.
			rbuf = System.Text.RegularExpressions.Regex.Replace(retbuf, "<[^<>]+>", "")
			rbuf = rbuf.Replace("&nbsp;", "")
			Return rbuf
		Catch ex As Exception
			WriteMon("Error", "Removing HTML from a string resulted in an exception: " & ex.Message)
			fDEBUG_SERVER("Error, removing HTML from a string resulted in an exception.  Source = " & retbuf)
			fDEBUG_SERVER("Error,   (Continued).                                      Exception = " & ex.Message)
			Return retbuf
		End Try


	End Function


	Public Function StripHTMLScript(ByRef retbuf As String, _
			   Optional ByVal LeaveVBCrLF As Boolean = False _
		) As String

		If StringIsNullOrEmpty(retbuf) Then Return ""

		Dim rbuf As String = ""
		Try
			' Removes script elements whose opening tag is followed by a body containing no '>'
			' character and then a closing script tag; a body containing '>' does not match and
			' stays in the text.
			rbuf = System.Text.RegularExpressions.Regex.Replace(retbuf, "((<[\s\/]*script\b[^>]*>)([^>]*)(<\/script>))", "")
			Return rbuf
		Catch ex As Exception
			WriteMon("Error", "Removing Script HTML from a string resulted in an exception: " & ex.Message)
			fDEBUG_SERVER("Error, removing Script HTML from a string resulted in an exception.  Source = " & retbuf)
			fDEBUG_SERVER("Error,   (Continued).                                      Exception = " & ex.Message)
			Return retbuf
		End Try


	End Function

	''' <summary>
	''' Insertion sort by lower-cased Name into a temporary copy, which is then written back. Only
	''' entries 0 to UBound-1 are copied, sorted and written back; the entry at UBound is not
	''' touched. On Error Resume Next means any failure silently leaves the list partly sorted.
	''' </summary>
	Public Sub SortAscending(ByRef ValueList() As HomeSeerAPI.Pair)
		On Error Resume Next

		' use the insertion sort method to sort the global
		' list of  event properties as pairs(they are easier to handle)

		Dim temp() As HomeSeerAPI.Pair
		Dim inserted As Boolean
		Dim i As Integer
		Dim j As Integer
		Dim insertValue As String
		Dim insertName As String
		Dim t1, t2 As Double

		ReDim temp(UBound(ValueList) - 1) ' a temporary array used for the sort

		Dim idx As Integer

		For idx = 0 To UBound(ValueList) - 1

			temp(idx).Name = ValueList(idx).Name
			temp(idx).Value = ValueList(idx).Value

		Next

		t1 = 1
		t2 = 1

		' The sort starts at index 1 because a single element at index 0 is already ordered; t2 is
		' the candidate slot, starting at i and moving left.
		For i = 1 To UBound(temp) '  ////////////////////////////////////////////////BEGIN FOR I sort loop

			insertValue = temp(i).Value
			insertName = temp(i).Name

			If i = 1 Then  ' special case, This is the first element

				t2 = 1

			Else

				t2 = i

			End If

			'--------------------------------------------------------
			Do Until (inserted = True)

				' When the element just left of the slot is smaller, entries t2..i-1 shift up one
				' place and the saved pair goes into slot t2; equal names keep moving left.
				If temp(t2 - 1).Name.ToLower < insertName.ToLower Then    'is the following element less
					' name than the other
					'yes
					For j = i To t2 Step -1 ' then slide everything up a notch

						If j = 0 Then Exit For

						temp(j).Name = temp(j - 1).Name
						temp(j).Value = temp(j - 1).Value

					Next

					' and put this one in

					temp(t2).Name = insertName
					temp(t2).Value = insertValue
					inserted = True

				Else ' above else goes with if

					'no
					t2 = t2 - 1 ' step through all the elements back to the begining
					' Reaching slot 0 means the pair is smaller than everything before it, so
					' everything shifts up and it goes first.
					If t2 = 0 Then
						For j = i To t2 Step -1

							If j = 0 Then Exit For

							temp(j).Name = temp(j - 1).Name
							temp(j).Value = temp(j - 1).Value

						Next
						temp(t2).Value = insertValue
						temp(t2).Name = insertName

						inserted = True
					End If

				End If

			Loop
			'-----------------------------------------------------

			inserted = False

		Next ' ////////////////////////////////////////////END FOR I LOOP

		For idx = 0 To UBound(ValueList) - 1

			ValueList(idx).Name = temp(idx).Name
			ValueList(idx).Value = temp(idx).Value

		Next

	End Sub

	''' <summary>
	''' Writes six unpadded fields joined by hyphens (year, month, day, hour, minute, second), the
	''' layout DateFromStringHSFormat reads back.
	''' </summary>
	Friend Function DateToStringHSFormat(ByVal dt As Date) As String
		Return dt.Year.ToString & "-" & dt.Month.ToString & "-" & dt.Day.ToString _
	   & "-" & dt.Hour.ToString & "-" & dt.Minute.ToString & "-" & dt.Second.ToString
	End Function

	''' <summary>
	''' Any input that is not exactly six hyphen-separated parts returns Date.MinValue; because '-'
	''' is the separator, no field can be negative.
	''' </summary>
	Friend Function DateFromStringHSFormat(ByVal s As String) As Date
		If Not s IsNot Nothing Then Return Date.MinValue
		If String.IsNullOrEmpty(s.Trim) Then Return Date.MinValue
		If Not s.Contains("-") Then Return Date.MinValue
		Dim ss As String() = s.Split(New Char() {"-"c})
		If ss Is Nothing Then Return Date.MinValue
		If ss.Length <> 6 Then Return Date.MinValue
		Dim ints(5) As Integer
		For i As Integer = 0 To 5
			Try
				' A non-numeric field becomes 0, which is fatal for year, month or day but allowed
				' for the time fields.
				ints(i) = Convert.ToInt32(ss(i))
			Catch ex As Exception
				ints(i) = 0
			End Try
		Next
		If ints(0) = 0 Then Return Date.MinValue
		If ints(1) = 0 Then Return Date.MinValue
		If ints(2) = 0 Then Return Date.MinValue

		Dim ret As Date = Date.MinValue

		Try
			' Out-of-range combinations such as month 13 or hour 25 throw here and fall back to
			' Date.MinValue.
			ret = New Date(ints(0), ints(1), ints(2), ints(3), ints(4), ints(5))
		Catch ex As Exception
			'Invalid date generated
			ret = Date.MinValue
		End Try

		Return ret

	End Function

	''' <summary>
	''' Polls about every millisecond and calls Application.DoEvents on each pass, so queued UI
	''' messages and event handlers run during the wait and may re-enter calling code.
	''' </summary>
	Public Sub wait(secs As Integer)
		Dim t1 As Date
		t1 = Now
		Do
			Thread.Sleep(1)
			Application.DoEvents()
		Loop While (DateDiff(DateInterval.Second, t1, Now) < secs)
	End Sub

	Public Sub wait(secs As [Double])
		Dim t1 As Date
		' Fractional seconds are converted to milliseconds, e.g. 1.5 waits about 1500 ms.
		t1 = Now.AddMilliseconds(secs*1000)
		Do
			Thread.Sleep(1)
			Application.DoEvents()
		Loop While (Now < t1)
	End Sub

	''' <summary>
	''' Same polling loop as wait, with the end time given in milliseconds.
	''' </summary>
	Public Sub waitms(ms As Integer)
		Dim t1 As Date
		t1 = Now.AddMilliseconds(ms)
		Do
			Thread.Sleep(1)
			Application.DoEvents()
		Loop While (Now < t1)
	End Sub

	Public Sub waitms(ms As [Double])
		Dim t1 As Date
		t1 = Now.AddMilliseconds(ms)
		Do
			Thread.Sleep(1)
			Application.DoEvents()
		Loop While (Now < t1)
	End Sub


	''' <summary>
	''' Reinterprets a 16-bit unsigned value as two's-complement signed, e.g. 40000 gives 40000 -
	''' 65536 = -25536; values outside 0 to 65535 give 0.
	''' </summary>
	Public Function nSigned(ByVal lUnsignedInt As Integer) As Integer

		If (lUnsignedInt > 65535) Or (lUnsignedInt < 0) Then
			nSigned = 0
		ElseIf lUnsignedInt > 32767 Then
			nSigned = lUnsignedInt - 65536
		Else
			nSigned = lUnsignedInt
		End If


	End Function


	''' <summary>
	''' Inverse of nSigned: -1 gives 65535, non-negative input passes through, and a result outside
	''' 0 to 65535 (e.g. -70000 gives -4464) becomes 0.
	''' </summary>
	Public Function lUnsigned(ByVal nSignedInt As Integer) As Integer


		If nSignedInt < 0 Then
			lUnsigned = nSignedInt + 65536
		Else
			lUnsigned = nSignedInt
		End If

		If (lUnsigned > 65535) Or (lUnsigned < 0) Then lUnsigned = 0

	End Function

	''' <summary>
	''' Generate a cookie string
	''' </summary>
	''' <param name="Name">Cookie Name</param>
	''' <param name="Value">Cookie Value</param>
	''' <param name="expire">Expiration Date. Can be in any parseable string. By default, no expiration</param>
	''' <param name="path">Cookie Path. By default /</param>
	''' <param name="secure">Not used.</param>
	''' <returns>A meta string that can be included in an html header to generate the cookie of interest</returns>
	Public Function GenCookieString_Real(ByVal Name As String, _
	   ByVal Value As String, _
	   Optional ByVal expire As String = "", _
	   Optional ByVal path As String = "/", _
	   Optional ByVal secure As Boolean = False) As String

		Dim mString As String
		Dim err As Boolean
		Dim tDate1 As Date

		' A null or blank name or value yields "" and no cookie.
		If Name Is Nothing Then Return ""
		If Value Is Nothing Then Return ""
		If Name.Trim = "" Then Return ""
		If Value.Trim = "" Then Return ""


		err = False
		Try

			If expire Is Nothing Then expire = ""
			If expire.Trim <> "" Then
				' An expiry that already contains "GMT" is used verbatim; otherwise it is parsed,
				' converted to universal time via the "U" format, reparsed and reformatted with a
				' " GMT" suffix. Unparseable text drops the expiry, leaving a session cookie.
				If InStr(expire.ToUpper, "GMT") = 0 Then
					Try
						tDate1 = Date.Parse(expire)
					Catch
						err = True
					End Try

					If err = True Then
						expire = ""
					Else
						expire = Format(tDate1, "U")
						tDate1 = CDate(expire)
						expire = Format(tDate1, "ddd, dd-MMM-yyyy HH:mm:ss") & " GMT" ' Sun, 07-Nov-2010 13:13:01 GMT
					End If
				End If
			End If


			mString = "<meta http-equiv=""Set-Cookie"" content="""
			' Name and value are URL-encoded as UTF-8; path and expiry are inserted without
			' encoding.
			mString = mString & HttpUtility.UrlEncode(Name, System.Text.Encoding.UTF8) & "=" & HttpUtility.UrlEncode(Value, System.Text.Encoding.UTF8) & ";"
			If expire.Trim <> "" Then mString = mString & " expires=" & expire & ";"
			mString = mString & " path=" & path & ";"
			mString = mString & """>"
			Return (mString)
		Catch ex As Exception
			WriteMon("Error", "Exception generating cookie " & Name & " at line " & Erl().ToString & ": " & ex.Message)
		End Try

		Return ""

	End Function

	''' <summary>
	''' True when no event with this reference is found, including when the event manager holds no
	''' events at all.
	''' </summary>
	Public Function CheckEvRefUnused(ByRef ref As Integer) As Boolean

		Dim e As New EventClass
		e = Nothing
		If EventManager.Count() > 0 Then e = EventManager.GetEvent(ref)
		If e Is Nothing Then
			Return True
		End If

		Return False

	End Function

	Public Function CheckDvRefUnused(ByRef ref As Integer) As Boolean
		Dim d As DeviceClass = Nothing

		' Any error in the lookup is skipped, leaving d as Nothing, so a failed lookup also
		' reports the reference as unused.
		On Error Resume Next

		d = Nothing
		' Devices are keyed in the list by "K" followed by the reference number.
		d = CType(Scheduler.Global_Lists.DeviceListSync("K" & ref.ToString), DeviceClass)
		If d Is Nothing Then
			Return True
		Else
			Return False
		End If

	End Function

#Region "Date & Time Functions"

	Public Function GetSystemUpTime() As String
		' Formats the time since gProgStartTime as days, hours, minutes and seconds through
		' FormatInterval.
		Return FormatInterval(gProgStartTime, Now, "D H M S")
	End Function

	Public Function GetDatePrefix(ByVal dt As DateTime) As String

		Dim cal As Calendar
		cal = CultureInfo.InvariantCulture.Calendar

		' Past dates 2 to 6 days back get the invariant English weekday name; later future dates
		' and anything older return "".
		If dt.Date = Today Then
			Return "Today"
		ElseIf DateDiff(DateInterval.Day, dt.Date, Today) = 1 Then
			Return "Yesterday"
		ElseIf DateDiff(DateInterval.Day, dt.Date, Today) = -1 Then
			Return "Tomorrow"
		ElseIf DateDiff(DateInterval.Day, dt.Date, Today) > 0 And DateDiff(DateInterval.Day, dt.Date, Today) < 7 Then
			Return cal.GetDayOfWeek(dt).ToString
		Else
			Return ""
		End If

	End Function

	Public Function FormatDate(ByVal dt As DateTime, Optional ByVal secs As Boolean = False) As String
		'Return the passed date as Today, Yesterday, Tomorrow or the short date, followed by the time

		Dim ret As String

		' Both Date.MinValue and the OLE automation zero date count as no date and give "".
		If dt = DateTime.MinValue Or dt = DateTime.FromOADate(0) Then Return ""

		'Apply a date prefix
		If dt.Date = Today Then
			ret = "Today"
		ElseIf DateDiff(DateInterval.Day, dt.Date, Today) = 1 Then
			ret = "Yesterday"
		ElseIf DateDiff(DateInterval.Day, dt.Date, Today) = -1 Then
			ret = "Tomorrow"
		Else
			' Dates other than today, yesterday or tomorrow use the current culture's short date
			' format.
			ret = dt.ToShortDateString
		End If

		If secs Then ret = ret & " " & dt.ToLongTimeString Else ret = ret & " " & dt.ToShortTimeString

		Return ret

	End Function


	''' <summary>
	''' Builds a select element of option_count entries; option_count, not the array length, bounds
	''' the loop. If it exceeds the array, the failing Append lines are skipped under On Error
	''' Resume Next.
	''' </summary>
	Public Function FormDropDown(ByRef label As String, _
				ByRef Field_Name As String, _
				ByRef options() As HomeSeerAPI.Pair, _
				ByRef option_count As Integer, _
				ByRef selected As Integer, _
				Optional ByRef OnChange As Boolean = False, _
		  Optional ByRef Disabled As Boolean = False) As String

		Dim fd As New StringBuilder

		Dim i As Integer

		Dim t_sel As String = ""
		Dim t_label As String = ""
		Dim t_disabled As String = ""

		On Error Resume Next

		' A non-empty label is followed by a line break so the list appears below it.
		If label <> "" Then t_label = "<br>"

		If Disabled Then
			t_disabled = "DISABLED "
		End If

		fd.Append(label & t_label)

		If OnChange Then
			fd.Append("<select class=""formdropdown"" name=""" & Field_Name & """ " & t_disabled & "size=""1"" onchange=""submit();"">" & vbCrLf)
		Else
			fd.Append("<select class=""formdropdown"" name=""" & Field_Name & """ " & t_disabled & "size=""1"">" & vbCrLf)
		End If

		For i = 0 To option_count - 1

			' selected is a zero-based index into options; a value outside the range leaves no
			' option marked.
			If i = selected Then ' this is the selected item
				t_sel = "selected "
			Else
				t_sel = ""
			End If

			fd.Append("<option " & t_sel & "value=""" & options(i).Value & """>" & options(i).Name & "</option>" & _
			vbCrLf)

		Next

		fd.Append("</select>" & vbCrLf)

		FormDropDown = fd.ToString

	End Function


	Public Function FormatInterval(ByVal dtmStart As Date, ByVal datend As Date, Optional ByVal strFormat As String = "D H M S") As String

		Dim lngSeconds As Integer
		Dim sngMinutes As Single
		Dim sngHours As Single
		Dim sngDays As Single
		Dim intDays As Integer
		Dim intHours As Integer
		Dim intMinutes As Integer
		Dim shtHours As Short
		Dim shtMinutes As Short
		Dim shtSeconds As Short

		Dim strDaysDisplay As String
		Dim strHoursDisplay As String
		Dim strMinutesDisplay As String
		Dim strSecondsDisplay As String
		Dim strReturnValue As String
		Dim strIntervalDelimiter As String

		Dim intHoursDisplay As Integer
		Dim intMinutesDisplay As Integer

		strIntervalDelimiter = ":"

		' The interval is rounded to whole seconds and then split through Single divisions into
		' days, hours, minutes and seconds remainders, e.g. 90061 seconds gives 1 day, 1 hour, 1
		' minute and 1 second.
		lngSeconds = CInt(datend.Subtract(dtmStart).TotalSeconds)

		sngMinutes = lngSeconds / 60
		sngHours = sngMinutes / 60
		sngDays = sngHours / 24

		' intHours and intMinutes are totals, not remainders, so "H M", "H:MM" and "M:SS" can show
		' values above 23 hours or 59 minutes.
		intDays = Int(sngDays)
		intHours = Int(sngHours)
		intMinutes = Int(sngMinutes)

		shtHours = Int((sngDays - intDays) * 24)
		shtMinutes = Int((sngHours - intHours) * 60)
		shtSeconds = (sngMinutes - intMinutes) * 60

		' A True comparison converts to -1 in Visual Basic, so subtracting it adds 1. Hours round
		' up when the minutes exceed 30, and minutes round up when the seconds exceed 30. For
		' example, 2 h 45 m 40 s in "H M" shows 46 minutes.
		intHoursDisplay = shtHours - (shtMinutes > 30)
		intMinutesDisplay = shtMinutes - (shtSeconds > 30)

		' A rounded-up 60 minutes or 24 hours carries into the next unit for the formats that
		' show the rounded value.
		If intMinutesDisplay = 60 And (strFormat = "D H M" Or strFormat = "D H:MM" Or strFormat = "D HH:MM" Or strFormat = "H M" Or strFormat = "H:MM") Then
			intMinutesDisplay = 0
			shtHours = shtHours + 1
			intHours = intHours + 1
			If shtHours = 24 Then
				shtHours = 0
				intDays = intDays + 1
			End If
		End If
		If intHoursDisplay = 24 And strFormat = "D H" Then
			intHoursDisplay = 0
			intDays = intDays + 1
		End If

		strDaysDisplay = "Days"
		strHoursDisplay = "Hours"
		strMinutesDisplay = "Minutes"
		strSecondsDisplay = "Seconds"
		' The singular is chosen after any carry, so a carry into the first day reads "1 Day".
		If intDays = 1 Then strDaysDisplay = "Day"

		Select Case strFormat

			Case "D H"

				If intHoursDisplay = 1 Then strHoursDisplay = "Hour"
				strReturnValue = intDays & " " & strDaysDisplay _
				& " " & intHoursDisplay & " " & strHoursDisplay

			Case "D H M"

				If shtHours = 1 Then strHoursDisplay = "Hour"
				If intMinutesDisplay = 1 Then strMinutesDisplay = "Minute"

				strReturnValue = intDays & " " & strDaysDisplay _
				& " " & shtHours & " " & strHoursDisplay _
				& " " & intMinutesDisplay & " " & strMinutesDisplay

			Case "D H M S"

				If shtHours = 1 Then strHoursDisplay = "Hour"
				If shtMinutes = 1 Then strMinutesDisplay = "Minute"
				If shtSeconds = 1 Then strSecondsDisplay = "Second"

				strReturnValue = intDays & " " & strDaysDisplay _
				& " " & shtHours & " " & strHoursDisplay _
				& " " & shtMinutes & " " & strMinutesDisplay _
				& " " & shtSeconds & " " & strSecondsDisplay

			Case "D H:MM"

				strReturnValue = intDays & " " & strDaysDisplay _
				& " " & shtHours & strIntervalDelimiter _
				& Format(intMinutesDisplay, "00")

			Case "D HH:MM"


				strReturnValue = intDays & " " & strDaysDisplay _
				& " " & Format(shtHours, "00") & strIntervalDelimiter _
				& Format(intMinutesDisplay, "00")

			Case "D HH:MM:SS"


				strReturnValue = intDays & " " & strDaysDisplay _
				& " " & Format(shtHours, "00") & strIntervalDelimiter _
				& Format(shtMinutes, "00") & strIntervalDelimiter _
				& Format(shtSeconds, "00")

			Case "H M"

				If intHours = 1 Then strHoursDisplay = "Hour"
				If intMinutesDisplay = 1 Then strMinutesDisplay = "Minute"

				strReturnValue = intHours & " " & strHoursDisplay _
				& " " & intMinutesDisplay & " " & strMinutesDisplay

			Case "H:MM"

				strReturnValue = intHours & strIntervalDelimiter _
				& Format(intMinutesDisplay, "00")

			Case "H:MM:SS"

				strReturnValue = intHours & strIntervalDelimiter _
				& Format(shtMinutes, "00") & strIntervalDelimiter _
				& Format(shtSeconds, "00")

			Case "M S"

				If intMinutes = 1 Then strMinutesDisplay = "Minute"
				If shtSeconds = 1 Then strSecondsDisplay = "Second"

				strReturnValue = intMinutes & " " & strMinutesDisplay _
				& " " & shtSeconds & " " & strSecondsDisplay

			Case "M:SS"

				strReturnValue = intMinutes & strIntervalDelimiter _
				& Format(shtSeconds, "00")


			' An unrecognised format string yields "".
			Case Else

				strReturnValue = ""

		End Select

		FormatInterval = strReturnValue


	End Function


#End Region

End Module
End Namespace
