Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Text
Imports System.IO
Imports Scheduler
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Web
Imports HomeSeerAPI
Imports Newtonsoft.Json.Linq
Imports System.Runtime.InteropServices
Imports System.Xml
Imports Scheduler.Device_TypeInfo_S
Imports System.IO.Compression
Imports System.Runtime.CompilerServices

Namespace SyvoNia
Partial Module Global_Utils

#Region "Users"
	''' <summary>
	''' Adds one user named "default" with id 1 to UserList and calls SaveUsers at once, so the next
	''' LoadUsers finds a file. LoadUsers calls it when the file is missing, or after a read error
	''' that left UserList empty.
	''' </summary>
	Public Sub Create_Default_Users()

		WriteMon("Warning", "Users configuration file was not found, creating a new one with default user.", "", 0, "HubServer", 0, True, 0, 0)

		Dim u As New Scheduler.Users
		u.username = "default"
		u.password = "default"
		u.Rights = 6
		u.id = 1
		UserList.Add(u.username, u)
		SaveUsers()

	End Sub

	''' <summary>
	''' Reads users.cfg into UserList, keyed by user name. The first line holds the expected count.
	''' Each later line has comma-separated hex fields: name, encrypted password, rights, then an
	''' optional page-access field and an optional id. If any line has no usable id, every user is
	''' renumbered after the loop.
	''' </summary>
	Public Sub LoadUsers()

		Dim line As String = ""
		Dim parts() As String
		Dim un As String = ""
		Dim pw As String = ""
		Dim u As Users
		Dim fileName As String = ""
		Dim count As Integer
		Dim temp2 As String = ""
		Dim n As Short = 0
		Dim count2 As Short = 0
		Dim fs As StreamReader = Nothing
		' perms falls back to 63 on each line whose fourth field is absent or fails to decode.
		' That value has the low six bits set.
		Dim perms As Integer = 63
		Dim id As Integer
		Dim noID As Boolean

		fileName = gExePath & "\Config\users.cfg"

		Try
			' When the file is missing, the defaults are created and nothing is read. An exception
			' from the existence check or from creating the defaults is logged, and loading stops.
			If File.Exists(FixPath(fileName)) = False Then
				Create_Default_Users()
				Exit Sub
			End If
		Catch ex As Exception
			WriteMon("Error", "Creating default users file failed - you may not be permitted to access the system: " & ex.Message, "", 0, "HubServer", 0, True, 0, 0)
			Exit Sub
		End Try

		Try
			fs = New StreamReader(FixPath(fileName))
		Catch ex As Exception
			WriteMon("Error", "Could not open user configuration file, user file was NOT loaded: " & ex.Message, "", 0, "HubServer", 0, True, 0, 0)
			Exit Sub
		End Try

		line = fs.ReadLine()
		' Val takes the leading number, so a blank or non-numeric header gives 0, and the count
		' check below will then warn.
		count = Val(line)

		Try


			Do Until fs.EndOfStream

				Err.Clear()

				line = fs.ReadLine()
				' Every line after the header is counted, including blank and short ones. For
				' example, header "2" with two users and a trailing blank line gives count2 = 3
				' and a warning.
				count2 = count2 + 1

				If line <> "" Then

					parts = Split(line, ",", , vbBinaryCompare)

					' UBound > 1 requires at least three fields (name, password, rights). Shorter
					' lines are skipped.
					If UBound(parts) > 1 Then

						Dim temp As String

						temp = parts(0).Trim
						un = DecodeHex(temp, Nothing)

						temp = parts(1).Trim
						temp2 = DecodeHex(temp, Nothing)

						' The password field is hex-decoded first and then decrypted, so UserList
						' holds the plain password that CheckUser compares.
						pw = CryptoAPI.DecryptData(temp2, "", "", "")

						temp = parts(2).Trim
						temp2 = DecodeHex(temp, Nothing)

						' An index error for a missing fourth field lands in this Catch, the same
						' as a decoding failure.
						Try
							temp = parts(3).Trim
							perms = DecodeHex(temp, Nothing)
						Catch ex As Exception
							perms = 63 ' Set all rights
						End Try

						Try
							' A missing or non-numeric fifth field sets noID. noID is never reset,
							' so one such line makes every user renumbered later. Lines read after
							' it also keep no id of their own.
							id = Convert.ToInt32(parts(4))
						Catch
							noID = True
						End Try

						If (un <> "") Then

							u = New Users
							u.username = un
							u.password = pw
							' A non-numeric rights field throws here, and the outer Catch ends the
							' load at this line.
							u.Rights = Convert.ToInt32(temp2)
							u.page_access = perms

							If Not noID Then
								u.id = id
							End If

							UserList.Add(u.username, u)

						End If ' valid user data.

					End If ' valid number of parts.


				End If ' <> ""

			Loop

		Catch ex As Exception
			' After a read error, the users already added are kept, and defaults are created only
			' when none were loaded. The count warning and the renumbering are skipped.
			WriteMon("Error", "Error reading user configuration file - incomplete user load: " & ex.Message, "", 0, "HubServer", 0, True, 0, 0)
			Try
				fs.Close()

			Catch
			End Try
			If UserList.Count = 0 Then
				Create_Default_Users()
			End If
			Exit Sub
		End Try

		If count2 <> count Then
			WriteMon("Warning", "User configuration file indicated " & count.ToString & " users, but " & count2.ToString & " were loaded - user configuration file may be corrupted.", "", 0, "HubServer", 0, True, 0, 0)
		End If

		Try
			fs.Close()
		Catch

		End Try

		' Ids are reassigned 1, 2, 3… in UserList's enumeration order, then saved, so the next
		' load reads explicit ids.
		If noID Then
			Dim c As Integer = 1
			For Each de As DictionaryEntry In UserList
				Dim userx As Users = de.Value
				userx.id = c
				c += 1
			Next
			SaveUsers() ' should only happen once
		End If
	End Sub

	''' <summary>
	''' Adds a user to memory
	''' Use SaveUsers() to save to users.cfg disk file
	''' </summary>
	''' <param name="u"></param>
	''' <remarks>Pass a User object to add</remarks>
	Public Sub AddUser(u As Users)
		' The smallest id from 1 to 1000 that no user holds is chosen. For example, ids 1, 2 and 4
		' give 3. If all are taken, the loop ends with newid = 1001. The passed object gets the id
		' even when its name already exists and it is not added. SaveUsers runs in both cases.
		Try

			Dim newid As Integer
			For newid = 1 To 1000
				If Not CheckID(newid) Then
					Exit For
				End If
			Next
			u.id = newid
			Try
				If UserList.ContainsKey(u.username) = False Then
					UserList.Add(u.username, u)
				End If
			Catch ex As Exception
			End Try

			' I should *always* SaveUsers()
			SaveUsers()
		Catch ex As Exception
			Console.WriteLine("Error adding user: " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' A linear scan that returns True when any stored user already has this id.
	''' </summary>
	Private Function CheckID(id As Integer) As Boolean
		For Each de As DictionaryEntry In UserList
			Dim user As Users = de.Value
			If user.id = id Then
				Return True
			End If
		Next

		Return False
	End Function

	''' <summary>
	''' Unlike the other lookups here, the name match is case-sensitive. It returns 0 when no user
	''' matches or the scan throws.
	''' </summary>
	Public Function GetUserID(user As String) As Integer
		Try
			For Each de As DictionaryEntry In UserList
				Dim u As Users = de.Value
				If u.username = user Then
					Return u.id
				End If
			Next
		Catch
		End Try
		Return 0
	End Function


	''' <summary>
	''' An empty UserList accepts any credentials. The first matching entry decides the result, and
	''' a match with Rights = 0 is refused. The ByRef arguments are not changed.
	''' </summary>
	Public Function CheckUser(ByRef username As String, ByRef password As String) As Boolean
		Dim u As Users
		Dim de As DictionaryEntry

		If UserList.Count = 0 Then
			CheckUser = True
		Else
			For Each de In UserList
				u = de.Value

				' For the guest account, the name "GUEST" in any case matches, and the password is
				' compared case-insensitively.
				If username.ToUpper = "GUEST" And u.username.ToUpper = "GUEST" And u.password.ToUpper = password.ToUpper Then
					If u.Rights = 0 Then
						CheckUser = False
					Else
						CheckUser = True
					End If
					Exit Function
				End If

				' For other users, the name is matched case-insensitively but the password must
				' match exactly.
				If u.username.ToUpper = username.ToUpper And u.password = password Then
					If u.Rights = 0 Then
						CheckUser = False
					Else
						CheckUser = True
					End If
					Exit Function
				End If
			Next
			CheckUser = False
		End If
	End Function

	Function CheckUserPageAccess(user As String, page_access As Scheduler.Users.ePAGE_ACCESS) As Boolean

		Try
			For Each de As DictionaryEntry In UserList
				Dim u As Users = de.Value
				If u.username.ToUpper = user.ToUpper Then
					' A bitwise test against the user's page_access mask. For example, a mask of
					' 63 with a flag of 4 gives 4, so the result is True. Only the first user
					' whose name matches case-insensitively is tested. An unknown user returns
					' False.
					If (u.page_access And page_access) <> 0 Then
						' (page_access = e.g. Scheduler.Users.ePAGE_ACCESS.PAGE_SETUP)
						Return True
					End If
					Return False
				End If
			Next
			Return False
		Catch ex As Exception
			Return False
		End Try
	End Function

	'' Checks to see if a user exists; checks only username, not password.
	Public Function CheckUserOnlyExists(ByVal user As String) As Boolean
		' An exception during the scan also returns False, so the caller sees the same result as
		' for a missing user.
		Try

			For Each de As DictionaryEntry In UserList
				Dim u As Users = de.Value
				If u.username.ToUpper = user.ToUpper Then
					Return True
				End If
			Next
			Return False
		Catch
			Return False
		End Try

	End Function


	' Checks to see if a user exists, checks both username AND password
	Public Function CheckUserExists(ByVal user As String, ByVal pass As String) As Boolean
		Try

			For Each de As DictionaryEntry In UserList
				Dim u As Users = de.Value
				' Rights are not checked, so a user with Rights = 0 still counts as existing here,
				' although CheckUser would refuse them.
				If u.username.ToUpper = user.ToUpper And u.password = pass Then
					Return True
				End If
			Next
			Return False
		Catch
			Return False
		End Try

	End Function

	Public Function GetLocalUser() As String

		Dim u As Users
		Dim de As DictionaryEntry

		For Each de In UserList
			u = de.Value

			' Returns the first user, in enumeration order, whose Rights contain every bit of
			' USER_RIGHTS_LOCAL, or "" when no user does.
			If ((u.Rights And USER_RIGHTS_LOCAL) = USER_RIGHTS_LOCAL) Then
				Return u.username
			End If

		Next
		Return ""
	End Function

#End Region

	''' <summary>
	''' Returns the last 100 entries of the log database.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Function GetDBLogData() As LogEntry()

		' Builds LogEntry objects from the newest log ids. It returns Nothing, not an empty array,
		' when there are no ids, no table, no rows or an exception.
		Dim Logs As New List(Of LogEntry)
		Dim t_cnt As Integer
		Dim row As Data.DataRow
		Dim this_entry As LogEntry = Nothing
		Dim t_seconds As Single
		Dim t_decimal As String = ""

		Try

			'need to get the CurrencyDecimalSep
			t_decimal = NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator 'Should be a "."
			t_cnt = HSDBLog.GetLogLastID()
			If t_cnt < 1 Then Return Nothing

			' The lower id bound is last − 100. For example, last id 40 gives −60 to 40. The dates
			' span the widest sentinels, and −1 and "" leave the other filters unset.
			Dim t_EventsDS As System.Data.DataSet = HSDBLog.GetLogMatch(t_cnt - 100, t_cnt, #1/1/1900#, #12/31/2999#,
																  "", "", -1, -1, True, -1, "", "", False, -1, False, False)
			If t_EventsDS IsNot Nothing Then
				Dim EventTable As Data.DataTable
				EventTable = t_EventsDS.Tables("Log")
				t_EventsDS.Dispose()
				If EventTable Is Nothing Then
					Return Nothing
				End If
				If EventTable.Rows.Count = 0 Then
					Return Nothing
				End If
				For Each row In EventTable.Rows
					If row Is Nothing Then
						Continue For
					End If
					this_entry = New LogEntry
					this_entry.LogErrorCode = Convert.ToInt32(row("ErrorCode"))
					this_entry.LogFrom = row("Log_From").ToString
					this_entry.LogPriority = Convert.ToInt32(row("Log_Priority"))
					this_entry.LogStyleColor = row("Log_ClassColor").ToString
					this_entry.LogText = row("Log_Entry").ToString
					this_entry.LogType = row("Log_Type").ToString
					this_entry.LogTime = Convert.ToDateTime(row("Log_DateTime"))
					' The culture's decimal separator is prefixed to the stored integer fraction,
					' and the text is parsed as seconds. For example, "." and 25 give ".25", which
					' adds 0.25 s, while 5 gives ".5", which adds 0.5 s.
					t_seconds = Convert.ToSingle(t_decimal & Convert.ToInt32(row("Log_Time_Fraction")).ToString)
					this_entry.LogTime = this_entry.LogTime.AddSeconds(t_seconds)
					' LogLength is the sum of the lengths of the type, the text and the time as
					' formatted by the current culture.
					this_entry.LogLength = this_entry.LogType.Length + this_entry.LogText.Length + this_entry.LogTime.ToString.Length
					this_entry.LogDevID = Convert.ToInt32(row("Log_DevID"))
					this_entry.LogEventID = Convert.ToInt32(row("Log_EventID"))
					Logs.Add(this_entry)
				Next
				EventTable.Dispose()
				Return Logs.ToArray() 'I now have an array of Logs
			Else
				Return Nothing
			End If
		Catch ex As Exception
			WriteMon("Error", "Exception in GetDBLogData: " & ex.Message, "", 0, "HubServer", 0, True, 0, 0)
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Maps UI filter arguments onto GetLogMatch. When no filter is active, it falls back to
	''' GetDBLogData, which returns only the newest entries.
	''' </summary>
	Public Function GetLogDetail_Real(ByVal Date_Start As Date, ByVal Date_End As Date, LogType As String, LogEntry As String, LogEntry_RegEx As Boolean, Priority_Start As Integer, Priority_End As Integer, Show_NoPri As Boolean, ErrorCode As Integer, ErrorCode_ShowAll As Boolean) As LogEntry()
		Dim Logs As New List(Of LogEntry)

		Dim this_entry As LogEntry = Nothing

		Dim row As Data.DataRow
		Dim t_seconds As Single

		Dim t_GetAll As Boolean = False

		Dim t_NewLogDateValue As Date = #1/1/1900#
		Dim t_OldLogDateValue As Date = #12/31/2999#

		' Date.MinValue and Date.MaxValue are replaced by the 1900 and 2999 sentinels that the
		' all-defaults test below looks for.
		If Date_Start > Date.MinValue Then
			t_NewLogDateValue = Date_Start
		End If
		If Date_End < Date.MaxValue Then
			t_OldLogDateValue = Date_End
		End If
		Dim t_PriorityStart As Integer = -1
		Dim t_PriorityEnd As Integer = -1
		If Not Show_NoPri Then
			t_PriorityStart = 1
			t_PriorityEnd = 9999999
		End If
		' A real range (End > Start) overrides the default. Otherwise a positive Start, or failing
		' that a positive End, selects one priority. For example, Start 5 with End 2 gives 5–5.
		' Start 0 with End 0 leaves −1/−1, or 1–9999999 when Show_NoPri is False.
		If Priority_End > Priority_Start AndAlso Not Priority_Start = Priority_End Then
			t_PriorityStart = Priority_Start
			t_PriorityEnd = Priority_End
		Else
			If Priority_Start > 0 Then
				t_PriorityStart = Priority_Start
				t_PriorityEnd = Priority_Start
			Else
				If Priority_End > 0 Then
					t_PriorityStart = Priority_End
					t_PriorityEnd = Priority_End
				End If
			End If

		End If

		If StringIsNullOrEmpty(LogType) Then LogType = ""
		If StringIsNullOrEmpty(LogEntry) Then LogEntry = ""

		Dim t_ErrorCode As Integer = -1
		If ErrorCode_ShowAll Then t_ErrorCode = -1
		' Only a positive ErrorCode narrows the search. Otherwise −1 (any code) is passed,
		' whatever ErrorCode_ShowAll holds.
		If ErrorCode > 0 Then t_ErrorCode = ErrorCode

		' The fallback needs every filter at its default. Because Show_NoPri = False forces
		' priorities 1–9999999, that setting never takes this path. LogEntry_RegEx plays no part
		' in this test.
		If t_NewLogDateValue = #1/1/1900# And t_OldLogDateValue = #12/31/2999# And t_PriorityStart = -1 And t_PriorityEnd = -1 And StringIsNullOrEmpty(LogType) And t_ErrorCode < 0 And StringIsNullOrEmpty(LogEntry) Then t_GetAll = True

		Dim t_decimal As String = ""
		Try

			'need to get the CurrencyDecimalSep
			t_decimal = NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator 'Should be a "."
			If t_GetAll Then
				Return GetDBLogData()
			End If
			Dim t_EventsDS As System.Data.DataSet = HSDBLog.GetLogMatch(
					-1, -1, t_NewLogDateValue, t_OldLogDateValue,
					LogType, "", t_PriorityStart, t_PriorityEnd, Show_NoPri, t_ErrorCode, "", LogEntry, LogEntry_RegEx, -1, False, False)
			If t_EventsDS IsNot Nothing Then
				Dim EventTable As Data.DataTable
				EventTable = t_EventsDS.Tables("Log")
				t_EventsDS.Dispose()
				If EventTable Is Nothing Then
					Return Nothing
				End If
				If EventTable.Rows.Count = 0 Then
					Return Nothing
				End If
				For Each row In EventTable.Rows
					If row Is Nothing Then
						Continue For
					End If
					this_entry = New LogEntry
					this_entry.LogErrorCode = Convert.ToInt32(row("ErrorCode"))
					this_entry.LogFrom = row("Log_From").ToString
					this_entry.LogPriority = Convert.ToInt32(row("Log_Priority"))
					this_entry.LogStyleColor = row("Log_ClassColor").ToString
					this_entry.LogText = row("Log_Entry").ToString
					this_entry.LogType = row("Log_Type").ToString
					this_entry.LogTime = CDate(row("Log_DateTime"))
					t_seconds = Convert.ToSingle(t_decimal & Convert.ToInt32(row("Log_Time_Fraction")).ToString)
					this_entry.LogTime = this_entry.LogTime.AddSeconds(t_seconds)
					this_entry.LogLength = this_entry.LogType.Length + this_entry.LogText.Length + this_entry.LogTime.ToString.Length
					this_entry.LogDevID = Convert.ToInt32(row("Log_DevID"))
					this_entry.LogEventID = Convert.ToInt32(row("Log_EventID"))
					Logs.Add(this_entry)
				Next
				EventTable.Dispose()
				Return Logs.ToArray() 'I now have an array of Logs
			Else
				Return Nothing
			End If
		Catch ex As Exception
			WriteMon("Error", "Exception in GetLogDetail_Real: " & ex.Message, "", 0, "HubServer", 0, True, 0, 0)
			Return Nothing
		End Try
	End Function

#Region "Set Global Current User Object"
	''' <summary>
	''' A stored user whose name matches case-insensitively becomes current. Failing that, a stored
	''' "Guest" becomes current. Otherwise a new guest object, which is not added to UserList, is
	''' kept in gGuestUser and used.
	''' </summary>
	Public Sub SetCurrentUserObj(ByRef u_user As String)
		Dim u As Users = Nothing
		Dim de As DictionaryEntry

		For Each de In UserList


			u = de.Value

			If UCase(u.username) = UCase(u_user) Then
				gCurrentUserObj = u
				Exit Sub
			End If
		Next
		For Each de In UserList
			u = de.Value
			If u.username.ToUpper = "GUEST" Then
				gCurrentUserObj = u
				Exit Sub
			End If
		Next

		gGuestUser = New Scheduler.Users
		gGuestUser.Rights = USER_RIGHTS_GUEST
		gGuestUser.username = "Guest"
		gCurrentUserObj = gGuestUser

	End Sub
#End Region


	''' <summary>
	''' Keeps, in order, the characters that IsAlpha accepts. An empty or Nothing input gives "".
	''' </summary>
	Public Function StrToAlpha(ByRef st As String) As String
		Dim w As Integer
		Dim temp As String = ""
		Dim s As String = ""

		For w = 1 To Len(st)
			temp = Mid(st, w, 1)
			If IsAlpha(temp) Then
				s = s & temp
			End If
		Next
		Return s

	End Function

	''' <summary>
	''' An empty string gives True because the loop never runs. After an error, the function logs it
	''' and falls off the end, returning False.
	''' </summary>
	Public Function IsStrAlpha(ByRef st As String) As Boolean
		Dim w As Integer
		Dim temp As String = ""
		Dim s As String = ""

		On Error GoTo ErrorPoint

		For w = 1 To Len(st)
			temp = Mid(st, w, 1)
			If Not IsAlpha(temp) Then
				Return (False)
			End If
		Next
		Return (True)

ErrorPoint:
		WriteErrorLog("Error in is alpha list : " & Err.Description & " : " & st)

	End Function

	Public Function XMLComment(ByRef sText As String) As String

		If sText Is Nothing Then
			Return ("")
		End If

		' The text is wrapped as an XML comment with a CRLF on each side. Nothing gives "".
		Return ("" & vbCrLf & "<!-- " & sText & " -->" & vbCrLf & "")

	End Function

	Public Function stripHTMLutil(ByVal strHTML As String) As String

		Dim objRegExp As Regex

		Dim strOutput As String = ""
		' The lazy match ends each tag at the nearest ">", and (.|\n) lets a tag span lines. For
		' example, "<b>Hi</b>" gives "Hi". A "<" with no later ">" is kept.
		objRegExp = New System.Text.RegularExpressions.Regex("<(.|\n)+?>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

		' Replace all HTML tag matches with the empty string
		strOutput = objRegExp.Replace(strHTML, "")

		stripHTMLutil = strOutput
		objRegExp = Nothing
	End Function

	''' <summary>
	''' Keeps "-", "." and digits, turns ":" into ".", and drops everything else. For example, "N
	''' 41:30" gives "41.30".
	''' </summary>
	Public Function stripLatLong(ByVal sIn As String) As String
		Dim x As Short
		Dim r As String = ""
		For x = 1 To Len(sIn)
			Select Case Asc(Mid(sIn, x, 1))
				Case 45 To 46 '- .
					r = r & Mid(sIn, x, 1)
				Case 48 To 57 '0-9
					r = r & Mid(sIn, x, 1)
				Case 58 ' :
					r = r & "."
			End Select
		Next
		Return r
	End Function

	''' <summary>
	''' Removes tags, decodes entities, trims, then deletes CR and LF without inserting spaces. For
	''' example, "&lt;p&gt;a &amp;amp;" &amp; vbCrLf &amp; "b&lt;/p&gt;" gives "a &amp;b". On an
	''' error, the same finishing steps run on whatever strReturn already held.
	''' </summary>
	Public Function StripTags(ByRef strContent As String) As String

		Dim strReturn As String = ""

		If String.IsNullOrEmpty(strContent) Then Return ""

		On Error GoTo catchall
		strReturn = stripHTMLutil(strContent)

		strReturn = HttpUtility.HtmlDecode(strReturn)
		strReturn = strReturn.Trim
		strReturn = strReturn.Replace(vbCr, "")
		strReturn = strReturn.Replace(vbLf, "")
		Return strReturn

catchall:
		strReturn = HttpUtility.HtmlDecode(strReturn)
		strReturn = strReturn.Trim
		strReturn = strReturn.Replace(vbCr, "")
		strReturn = strReturn.Replace(vbLf, "")
		Return strReturn

	End Function

	Public Sub ClearEventLog()
		' Does nothing when no log system has been set.
		If gLogSystem IsNot Nothing Then gLogSystem.ClearLog()
	End Sub

End Module
End Namespace
