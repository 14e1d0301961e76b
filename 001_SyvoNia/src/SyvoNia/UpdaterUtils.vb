Imports System.Threading
Imports System.IO
Imports System.Net
Imports HomeSeer.PluginSdk.Logging
Imports Scheduler

Namespace SyvoNia
''' <summary>
''' Shared state lives in module-level fields. UpdatesFileLines and UpdaterData hold the parsed and
''' raw updates file. DownloadParts, DownloadPartsLock, MREV_StartDownloading and DownloadInProgress
''' connect callers to the worker thread that InitUpdater starts.
''' </summary>
Module UpdaterUtils

#Region "Old Declares"

	Public Declare Function SetupCopyOEMInf Lib "setupapi.dll" Alias "SetupCopyOEMInfA" (ByVal SourceInfFileName As String, ByVal OEMSourceMediaLocation As String, ByVal OEMSourceMediaType As Int32, ByVal CopyStyle As Int32, ByVal DestinationInfFileName As String, ByVal DestinationInfFileNameSize As Int32, ByRef RequiredSize As Int32, ByVal DestinationInfFileNameComponent As String) As Int32

	Private Declare Function AddFontResource Lib "gdi32" Alias "AddFontResourceA" (ByVal lpFilename As String) As Int32
	Private Declare Function GetLastError Lib "kernel32" () As Int32
	Private Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hWnd As Int32, ByVal wMsg As Int32, ByVal wParam As Int32, ByVal lParam As Int32) As Int32
	Private Const HWND_BROADCAST As Long = &HFFFF&
	Private Const WM_FONTCHANGE As Int32 = &H1D
	Private Const MAX_PATH As Int32 = 260
	Private Const HKEY_LOCAL_MACHINE As Int32 = &H80000002
	Private Const REG_SZ As Int32 = 1
	Private Declare Function RegSetValueEx Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Int32, ByVal lpValueName As String, ByVal Reserved As Int32, ByVal dwType As Int32, ByRef lpData As Object, ByVal cbData As Int32) As Int32
	Private Declare Function RegOpenKey Lib "advapi32.dll" Alias "RegOpenKeyA" (ByVal hKey As Int32, ByVal lpSubKey As String, ByRef phkResult As Int32) As Int32
	Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Int32) As Int32 'For Reg Install

#End Region

#Region "All Updater Declares"
	''' <summary>
	''' Field positions in the header line (element 0 of UpdatesFileLines) once it is split on
	''' commas; NeedNewNotices reads index 3 of it. IsDownloadPending also applies UPDATE_NAME to a
	''' part line, where index 0 is the same Name column as Part_Entry.Name.
	''' </summary>
	Public Const UPDATE_NAME As Short = 0
	Public Const UPDATE_UPDATER_VERSION As Short = 1
	Public Const UPDATE_SERIAL_NUMBER As Short = 2
	Public Const UPDATE_NOTICES As Short = 3

#Region "Updater Section"
	''' <summary>
	''' Bit flags tested against the numeric third column of an install.txt instruction in
	''' InstallFiles. PROD_LINUX turns a copy into a delete, PROD_WINDOWS keeps an existing
	''' destination file, and PROD_HOMETROLLER hands the copied file to hsiface.InstallScript. The
	''' values are powers of two so they can be combined, e.g. 16 Or 8 = 24.
	''' </summary>
	Public Const PROD_STANDARD As Integer = &H1
	Public Const PROD_PROSW As Integer = &H2
	Public Const PROD_PROHW As Integer = &H4
	Public Const PROD_HOMETROLLER As Integer = &H8
	Public Const PROD_WINDOWS As Integer = &H10
	Public Const PROD_LINUX As Integer = &H20

	''' <summary>
	''' Compared as trimmed strings with the Update_Type column. After installing a part whose type
	''' is PART_TYPE_SCRIPT or PART_TYPE_OTHER, UpdateSingleComponent records a ScriptVersions.txt
	''' entry for it.
	''' </summary>
	Public Const PART_TYPE_EXE As String = "1"
	Public Const PART_TYPE_INSTALLER As String = "2"
	Public Const PART_TYPE_SCRIPT As String = "3"
	Public Const PART_TYPE_PLUGIN As String = "4"
	Public Const PART_TYPE_OTHER As String = "5"
	''' <summary>
	''' Set by UpdaterStartDownloads and at the start of each worker pass; cleared by CancelDownload
	''' and at the end of the pass. The worker tests it only before each part, so a cancel takes
	''' effect at the next part boundary and the part in progress still downloads and installs.
	''' </summary>
	Public DownloadInProgress As Boolean
	' Variables, these mostly are used to hold temp values used by functions
	' but in this case are used only to pass information avoiding very large
	' lists of parameters and other code structures.
	Private UpdaterThread As System.Threading.Thread
	''' <summary>
	''' Filled by LoadUpdatesFile. Element 0 is the header line, and the array ends with one extra
	''' empty slot beyond the last kept line.
	''' </summary>
	Public UpdatesFileLines() As String 'Contains the lines of the updates file
	''' <summary>
	''' NeedNewNotices compares the notices field of this copy with the current UpdatesFileLines;
	''' when either array is Nothing it reports that notices are needed.
	''' </summary>
	Public LastUpdatesFileLines() As String 'Contains the lines of the last version of the updates file
	''' <summary>
	''' Starts unsignalled. UpdaterStartDownloads sets it and the worker resets it as soon as it
	''' wakes, so each Set leads to one pass. Several Sets before the worker wakes collapse into one
	''' pass, and a Set during a pass triggers another pass right after it.
	''' </summary>
	Public MREV_StartDownloading As New ManualResetEvent(False)
	''' <summary>
	''' Items are comma-separated lines; IsPendingInstall matches only their first field.
	''' </summary>
	Public PendingParts As New List(Of String)
	Public NewNotices As Boolean = False
	''' <summary>
	''' One queued update. update carries a whole comma-separated updater line read through
	''' Part_Entry indexes. ULineKey is the key used to look up the matching row in colUpdaterLines,
	''' so the worker can re-render that row after installing.
	''' </summary>
	Public Class DownloadPart
		Public update As String = ""
		Public ULineKey As String = ""

	End Class

	''' <summary>
	''' Column positions of a part line once split on commas. Indexing past the last field throws,
	''' so a line needs every column up to the highest one read, e.g. 13 fields for Reg_Name in
	''' UpdaterDownloadProc. The placeholder lines built in LoadUpdatesFile have 15 fields, which
	''' puts remoteserverunavailable.htm in the InfoFile column.
	''' </summary>
	Public Enum Part_Entry
		Name = 0
		Filename = 1
		Path = 2
		Version = 3
		ProductType = 4
		Source = 5
		FTP_Host = 6
		FTP_Path = 7
		FTP_File = 8
		Update_Type = 9
		Cost = 10
		Provider = 11
		Reg_Name = 12
		Icon = 13
		InfoFile = 14
		SKU = 15
		More_Info = 16
	End Enum

	''' <summary>
	''' Queue consumed by UpdaterDownloadProc, which holds DownloadPartsLock for a whole pass,
	''' downloads included. Any caller that takes the lock to change the queue waits until the pass
	''' ends. After a pass the list holds only parts whose download failed.
	''' </summary>
	Public DownloadParts As New List(Of DownloadPart)
	Public DownloadPartsLock As New Object
	''' <summary>
	''' Raw updates text stored by GetUpdatesFile, always ending in CRLF. LoadUpdatesFile parses it
	''' when called with an empty file name and no single line.
	''' </summary>
	Private UpdaterData As String = ""

#End Region '****************** Updater Section *****************

#End Region 'End of all Updater Declares

	''' <summary>
	''' Doubles every backslash, e.g. C:\App becomes C:\\App, for text that is later read with
	''' backslash escapes.
	''' </summary>
	Public Function FixMessage(ByVal mess As String) As String
		Return Replace(mess, "\", "\\")
	End Function
	''' <summary>
	''' Returns an empty string on success, otherwise a message. When updater_override.txt exists in
	''' gExePath, it is parsed from disk and nothing is downloaded. Otherwise GetUpdatesFile fills
	''' UpdaterData, and LoadUpdatesFile is called with an empty file name so it parses that text.
	''' Get_Remote_Updates is False here, so lines starting with "@" are kept as written rather than
	''' fetched.
	''' </summary>
	Public Function Download_and_Load_Control_File() As String
		Dim tmp As String = ""
		Try
			Dim smf As String = ""
			If My.Computer.FileSystem.FileExists(FixPath(gExePath & "\updater_override.txt")) Then
				smf = "\updater_override.txt"
				WriteMon(ELogType.Warning, "HomeSeer Updater", "Using updater override file: updater_override.txt for updates!")
			Else
				smf = ""
				' GetUpdatesFile returns an empty string on success; any text it returns is an
				' error, and UpdatesFileLines is then left as it was.
				tmp = GetUpdatesFile(gExePath)
				If StringIsNullOrEmpty(tmp) = False Then Return tmp
			End If
			LoadUpdatesFile(smf, UpdatesFileLines, False, "", "")
		Catch ex As Exception
			WriteMon(ELogType.Error, "HomeSeer Updater", "Processing updates: " & ex.Message)
			Return "Exception in Download and Loading of Control File: " & ex.Message
		End Try
		Return ""

	End Function

	''' <summary>
	''' Any edition other than Professional, including ones not listed, yields Standard.
	''' </summary>
	Friend Function Edition() As String
		Select Case clsRegister.GetHSEdition
			Case clsRegister.editions.Professional
				Return "Professional"
			Case clsRegister.editions.Standard
				Return "Standard"
			Case Else
				Return "Standard"
		End Select
	End Function
	''' <summary>
	''' True means the notices changed. It compares the trimmed fourth field of the two header
	''' lines, e.g. "...,N12" against "...,N12 " gives False. A missing array, a header with fewer
	''' than four fields, or any exception while splitting also gives True, so notices are shown
	''' rather than skipped.
	''' </summary>
	Public Function NeedNewNotices() As Boolean
		If UpdatesFileLines Is Nothing Or LastUpdatesFileLines Is Nothing Then Return True
		Try
			Dim az() As String = Split(LastUpdatesFileLines(0), ",")
			Dim bz() As String = Split(UpdatesFileLines(0), ",")
			If UBound(az) < 3 Or UBound(bz) < 3 Then Return True
			If bz(UPDATE_NOTICES).Trim = az(UPDATE_NOTICES).Trim Then Return False
			Return True
		Catch ex As Exception
			Return True
		End Try
	End Function

	''' <summary>
	''' Builds FileLines from SingleLine when given, else from the file gExePath &amp; fname, else
	''' from UpdaterData. Each line has tabs removed and is trimmed. With Get_Remote_Updates set, a
	''' line starting with "@" is replaced by text fetched from that URL or by a placeholder part
	''' line. Kept lines fill indexes 0 to count-1 and one empty slot follows, e.g. two kept lines
	''' give a three-element array. Returns True when it finishes; an error reading fname is not
	''' caught here.
	''' </summary>
	Friend Function LoadUpdatesFile(ByVal fname As String,
									ByRef FileLines() As String,
									ByRef Get_Remote_Updates As Boolean,
									ByVal SingleLine As String,
									ByVal update_name As String) As Boolean

		Dim s As String = ""
		Dim remote_line As String = ""
		Dim lc As Integer = 0
		Dim k As Integer = 0
		Dim j As Short
		Dim p() As String
		Dim q() As String
		Dim r As System.Uri = Nothing
		Dim prev_file_name As String = ""
		Dim segments() As String = Nothing
		' Template for placeholder rows. The word "for " is swapped with the part name plus a
		' space, e.g. name Foo gives "Plug-in information Foo is temporarily unavailable"; with no
		' name the word is just removed.
		Dim update_not_available As String = "Plug-in information for is temporarily unavailable"

		LoadUpdatesFile = False
		' Discards whatever array the caller passed in before rebuilding it.
		ReDim FileLines(0)
		If update_name <> "" Then update_not_available = update_not_available.Replace("for ", update_name & " ") Else update_not_available = update_not_available.Replace("for ", "")
		If SingleLine = "" Then
			If fname <> "" Then
				' Splits on CR only; the LF left at the start of the next line is removed by the
				' Trim below.
				q = My.Computer.FileSystem.ReadAllText(FixPath(gExePath & fname)).Split(Chr(13))
			Else
				' Splitting on both CR and LF with RemoveEmptyEntries drops blank lines, so CRLF
				' endings never leave empty entries.
				q = UpdaterData.Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
			End If

		Else
			q = New String(0) {}
			q(0) = SingleLine
		End If
		For k = 0 To UBound(q)
			s = q(k)
			Try
				'remove tabs that may be added by notepad
				s = Replace(s, vbTab, "").Trim
				'copy updates file from web
				If s.StartsWith("@") And Get_Remote_Updates Then
					' Text after the "@" is the URL to fetch. The fetched text replaces the whole
					' line, then goes through the same comment and field filtering as a local
					' line.
					Dim urllocation As String = s.Trim.Substring(1) 'remove the "@" at the beginning

					Try
						'make sure this is a HTTP address
						'we currently do not have a case for FTP and FTPS
						'but can be added if necessary
						Try
							r = New System.Uri(urllocation)
						Catch ex As Exception
							r = Nothing
							' An unparsable URL still yields a row, tagged U1, so the page can
							' show the item as unavailable instead of dropping it.
							s = "(U1) " & update_not_available & ",,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,remoteserverunavailable.htm"
						End Try

						If r IsNot Nothing Then
							segments = r.Segments

							prev_file_name = ""
							If segments IsNot Nothing AndAlso segments.Length > 0 Then
								' The last path segment names the item in the failure row, e.g. a
								' URL ending in /plugins/foo.txt gives foo.txt.
								prev_file_name = segments(segments.Length - 1)
								If prev_file_name Is Nothing Then prev_file_name = ""
							End If

							If (r.Scheme = System.Uri.UriSchemeHttp) OrElse (r.Scheme = System.Uri.UriSchemeHttps) Then

								' The shared timeout is lowered to 5 for this fetch and put back
								' once URLAction returns.
								Dim old_timeout As Integer = gRemoteTimeout
								gRemoteTimeout = 5 'temporary timeout while checking available updates
								'an http is also an hswebrequest
								Dim hswebrequest_obj As New HSWebRequest
								remote_line = hswebrequest_obj.URLAction(urllocation, "GET", "", "", True)
								gRemoteTimeout = old_timeout

								' The response is judged by its text, not a status code. It counts
								' as a failure when it starts with "unable" or "error", or
								' contains "404" or "timed out" anywhere, ignoring case.
								If remote_line.Trim.ToLower.StartsWith("unable") Or
									remote_line.Trim.ToLower.StartsWith("error") Or
									remote_line.Trim.ToLower.Contains("404") Or
									remote_line.Trim.ToLower.Contains("timed out") Then

									' U2 row: when the URL has a file name, that name and the host
									' go into the Name field after a line break so both show in
									' the row.
									s = "(U2) " & update_not_available
									If String.IsNullOrEmpty(prev_file_name.Trim) = True Then
										s = s & " (from " & r.Host & "),,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,remoteserverunavailable.htm"
									Else
										s = s & ".<br>" & vbNewLine & "(" & prev_file_name & " from " & r.Host & "),,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,remoteserverunavailable.htm"
									End If
									WriteMon(ELogType.Error, "HomeSeer Updater", "An item in the Updater is temporarily unavailable: " & remote_line & " Item: " & urllocation)
									AddStatusText("An item in the Updater is temporarily unavailable: " & remote_line, "#000080")

								Else

									s = remote_line.Trim
									' A fetched line starting with % or '% is discarded.
									If s.StartsWith("%") Or s.StartsWith("'%") Then s = ""

								End If

							ElseIf r.Scheme = System.Uri.UriSchemeFtp Then
								'FTP protocol is not going to be supported for remote updates
								'for security reasons.
								WriteMon(ELogType.Error, "HomeSeer Updater", "FTP is not supported for remote updates")
								AddStatusText("FTP is not supported for remote updates", "#000080")
								' FTP and any unknown scheme leave an empty line, which the filter
								' below drops.
								s = ""

							Else
								WriteMon(ELogType.Error, "HomeSeer Updater", "Error accessing remote update, unknown protocol: " & s)
								AddStatusText("Error accessing remote update, unknown protocol: " & s, "#FF0000")
								s = ""
							End If
						End If
					Catch ex As Exception
						' The U3 row covers any other failure during the fetch, such as an
						' exception from the request.
						s = "(U3) " & update_not_available & ",,,XXXXXXXX,&hFF,2,,,,999,Unknown,Unknown,Unknown,,remoteserverunavailable.htm"
					End Try
				End If

				' Drops the leading quote from a line starting '%<HS so the filter below keeps it
				' instead of treating it as a comment, e.g. '%<HS x becomes %<HS x.
				If Left(s, 6) = "'%<HS " Then s = Mid(s, 2)

				' And binds tighter than Or. A line is kept when it is non-empty and does not
				' start with a quote, or when it starts with two quotes. So 'note is dropped,
				' while ''note and an unfetched @url line are kept.
				If s <> "" And s.StartsWith("'") = False Or s.StartsWith("''") Then
					lc = lc + 1
					' Growing to lc gives lc+1 elements while only index lc-1 is written, which
					' leaves the empty trailing slot.
					ReDim Preserve FileLines(lc) ' this makes a new element
					p = Split(s.Replace(vbTab, ""), ",")
					' A line without commas is stored trimmed; otherwise each field is trimmed and
					' rejoined, e.g. "a , b" becomes "a,b".
					If UBound(p) > 0 Then
						For j = 0 To UBound(p)
							p(j) = p(j).Trim
						Next
						s = Join(p, ",")
					End If
					FileLines(lc - 1) = s
				End If
			Catch ex As Exception
				' A failure on one line is logged and that line is skipped; the loop continues
				' with the next line.
				WriteMon(ELogType.Error, "HomeSeer Updater", "Error accessing remote update: " & s & ", " & ex.Message)
				AddStatusText("Error accessing remote update: " & s & ", " & ex.Message, "#FF0000")
			End Try
		Next
		Return True
	End Function

	''' <summary>
	''' The match is case-insensitive and trimmed: pname " MyPlug" matches an item "myplug,2.0". A
	''' Nothing list is replaced with an empty one, and empty items or items that fail to split are
	''' skipped.
	''' </summary>
	Friend Function IsPendingInstall(ByVal pname As String) As Boolean
		If StringIsNullOrEmpty(pname) Then Return False
		If PendingParts Is Nothing Then PendingParts = New List(Of String)
		If PendingParts.Count < 1 Then Return False
		Dim line() As String
		For Each item As String In PendingParts
			If StringIsNullOrEmpty(item) Then Continue For
			line = Split(item, ",")
			Try
				If line(0).Trim.ToLower = pname.Trim.ToLower Then Return True
			Catch ex As Exception

			End Try
		Next
		Return False
	End Function

	''' <summary>
	''' Looks up sName in Updates3\ScriptVersions.txt under the given gExePath, which here is the
	''' parameter, not the module field. Entries are name||version lines, and the first exact,
	''' case-sensitive match returns its version, e.g. "MyScript||1.2" gives 1.2. No file, no match
	''' or any error gives an empty string.
	''' </summary>
	Friend Function GetScriptsVersion(ByVal gExePath As String, ByVal sName As String) As String

		Dim fVers As String = ""

		Dim FileLines() As String
		Dim subLine() As String
		Dim ichar As Int16

		On Error Resume Next

		fVers = GetFile(gExePath & "\Updates3\ScriptVersions.txt")

		If fVers = "" Then
			Return ""
		Else
			FileLines = Split(fVers, vbNewLine)

			For ichar = 0 To UBound(FileLines)
				If FileLines(ichar).Trim <> "" Then   '*** need to skip empty strings
					If InStr(FileLines(ichar), "||") > 0 Then  '*** need to skip lines that do not include the delimiter
						subLine = Split(FileLines(ichar).Trim, "||")

						If subLine(0) = sName Then
							Return subLine(1)
						End If
					End If
				End If
			Next
		End If

		Return ""

	End Function


	''' <summary>
	''' Builds major.minor.build.private from the file's version resource, e.g. 1.2.3.4. A missing
	''' file, an empty name or an exception gives an empty string.
	''' </summary>
	Friend Function GetFileVersion(ByVal fname As String) As String
		Dim rstr As String = ""

		If fname = "" Then Return ""
		Try
			If System.IO.File.Exists(fname) Then
				Dim a As System.Diagnostics.FileVersionInfo
				a = System.Diagnostics.FileVersionInfo.GetVersionInfo(fname)
				rstr = CStr(a.FileMajorPart) & "." & CStr(a.FileMinorPart) & "." & CStr(a.FileBuildPart) & "." & CStr(a.FilePrivatePart)
			End If
		Catch ex As Exception
		End Try
		Return rstr
	End Function
	''' <summary>
	''' Compares dotted parts left to right and returns True at the first part where this_Ver is
	''' lower than installed_Ver. For example, ("1.2.3", "1.3.0") gives True and ("1.3", "1.2")
	''' gives False. Versions with different part counts, an empty argument or equal versions give
	''' False.
	''' </summary>
	Friend Function OlderVersion(ByVal this_Ver As String, ByVal installed_Ver As String) As Boolean
		'Compare two versions, and return True if this_Ver should be installed over installed_Ver
		Dim i As Int16

		On Error Resume Next

		If Len(this_Ver) = 0 Or Len(installed_Ver) = 0 Then

			Return False
		End If

		Dim parts() As String = Split(this_Ver, ".")
		Dim instparts() As String = Split(installed_Ver, ".")
		If UBound(parts) <> UBound(instparts) Then Return False 'not comparable versions

		For i = 0 To UBound(instparts)
			' Parts are compared by numeric value first. On a tie, zero-padded text decides, e.g.
			' "1a" and "1b" both have value 1, but "000000001a" sorts before "000000001b", so "1a"
			' counts as lower.
			If CDbl(Val(parts(i))) > CDbl(Val(instparts(i))) Then Return False
			If CDbl(Val(parts(i))) < CDbl(Val(instparts(i))) Then Return True
			If parts(i).PadLeft(10, "0"c) > instparts(i).PadLeft(10, "0"c) Then Return False
			If parts(i).PadLeft(10, "0"c) < instparts(i).PadLeft(10, "0"c) Then Return True
		Next

		'same version
		Return False
	End Function

	''' <summary>
	''' Returns a link that opens HTMLFile in a new 550 by 400 window through window.open; an empty
	''' HTMLFile yields an empty string.
	''' </summary>
	Friend Function Updater_Hyperlink_Window(ByRef HTMLFile As String, ByVal LinkText As String) As String
		Dim retstr As String

		If StringIsNullOrEmpty(HTMLFile) Then Return ""
		If StringIsNullOrEmpty(LinkText) Then LinkText = ""

		retstr = "<style=""font-size:8pt;"">"
		retstr = retstr & "<a onClick=""window.open('" & HTMLFile & "', '_blank', 'width=550,height=400,top=0,left=0,location=no,menubar=no,resizable=yes,scrollbars=yes,status=no,titlebar=yes,toolbar=no');"""
		retstr = retstr & " href=""javascript://"">" & LinkText & "</a>" & vbNewLine

		Return retstr

	End Function

	''' <summary>
	''' Returns an anchor whose target is a fixed window name, so the browser reuses one window for
	''' every such link. When ImageFile is given, the image tag follows LinkText inside the anchor.
	''' An empty URL yields an empty string.
	''' </summary>
	Friend Function Updater_Hyperlink(ByRef URL As String, Optional ByVal LinkText As String = "", Optional ByVal ImageFile As String = "", Optional ByVal ImageWidth As Integer = 0, Optional ByVal ImageHeight As Integer = 0, Optional ByVal ImageBorder As Integer = 0) As String

		Dim rstr As String

		If StringIsNullOrEmpty(URL) Then Return ""
		If StringIsNullOrEmpty(LinkText) Then LinkText = ""

		rstr = "<a href='"

		rstr = rstr & URL & "' target='HomeSeerStore'>"
		If Not StringIsNullOrEmpty(LinkText) Then rstr = rstr & LinkText

		If Not StringIsNullOrEmpty(ImageFile) Then
			rstr = rstr & "<img src='" & ImageFile & "' width='" & ImageWidth.ToString & "' height='" & ImageHeight.ToString & "'"
			rstr = rstr & " border='" & ImageBorder.ToString & "'>"
		End If

		rstr = rstr & "</a>" & vbNewLine
		Return rstr

	End Function
	''' <summary>
	''' Matches pname against the trimmed first field of each queued part, case-sensitively, unlike
	''' IsPendingInstall. Parts whose update text is empty or has no comma are ignored.
	''' </summary>
	Friend Function IsDownloadPending(ByVal pname As String) As Boolean
		Dim line() As String
		If StringIsNullOrEmpty(pname) Then Return False
		If DownloadParts Is Nothing Then Return False
		If DownloadParts.Count < 1 Then Return False

		For Each item As DownloadPart In DownloadParts
			If StringIsNullOrEmpty(item.update) Then Continue For
			If item.update.Contains(",") = False Then Continue For
			line = Split(item.update, ",")
			Try
				If line(UPDATE_NAME).Trim = pname.Trim Then Return True
			Catch ex As Exception

			End Try
		Next
		Return False
	End Function

	'Prepare the HomeSeer system for downloading updates
	'Create needed folders
	Friend Sub UpdaterPrepForUpdates()
		' DownloadUpdate saves into Updates3\Zips and UpdateSingleComponent reads from it, so both
		' folders are created here when missing; creation errors are ignored.
		If Dir(FixPath(gExePath & "\Updates3"), FileAttribute.Directory) = "" Then
			Try
				MkDir(FixPath(gExePath & "\Updates3"))
			Catch ex As Exception
			End Try
		End If
		If Dir(FixPath(gExePath & "\Updates3\Zips"), FileAttribute.Directory) = "" Then
			Try
				MkDir(FixPath(gExePath & "\Updates3\Zips"))
			Catch ex As Exception
			End Try
		End If
	End Sub

	''' <summary>
	''' The event stays signalled until a worker resets it. A call made before InitUpdater has
	''' started the thread still leads to one pass once the thread runs.
	''' </summary>
	Public Sub UpdaterStartDownloads()
		DownloadInProgress = True
		MREV_StartDownloading.Set()
	End Sub
	''' <summary>
	''' Only clears the flag through CancelDownload; the worker stops at its next part boundary.
	''' </summary>
	Friend Sub UpdaterStopDownloading()
		CancelDownload()
	End Sub

	''' <summary>
	''' Starts the worker when there is none or the previous one has ended, so this method never
	''' starts a second UpdaterDownloadProc while one is alive.
	''' </summary>
	Public Sub InitUpdater()

		Dim BothStart As Boolean = False

		If UpdaterThread Is Nothing Then BothStart = True Else If UpdaterThread.IsAlive = False Then BothStart = True

		If BothStart Then
			UpdaterThread = New System.Threading.Thread(AddressOf UpdaterDownloadProc)
			' The timestamp in the name tells successive worker threads apart.
			UpdaterThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Updater Download"
			UpdaterThread.Start()
		End If

	End Sub
	Public Sub CancelDownload()
		DownloadInProgress = False
		WriteMon(ELogType.Error, "HomeSeer Updater", "Cancelling the download process, this may take a moment to complete.")
		AddStatusText("Cancelling the download process, this may take a moment to complete.", "#008000")
	End Sub
	''' <summary>
	''' Worker loop: waits on MREV_StartDownloading, then walks every DownloadPart under
	''' DownloadPartsLock. For each part it unloads the plugin named in Reg_Name if loaded,
	''' downloads with DownloadUpdate, installs with UpdateSingleComponent, and queues a re-render
	''' of the part's page row. It then rescans interfaces and re-initialises any plugin it
	''' unloaded. Parts whose download failed are kept for the next pass; parts that downloaded but
	''' failed to install are not kept.
	''' </summary>
	Public Sub UpdaterDownloadProc()
		Dim MyDownloadParts As New List(Of DownloadPart)
		Dim install_info() As String
		Dim ShutDownThisPass As Boolean
		Dim hpa_uBound As Integer
		Dim hpa_bar_ctr As Integer
		Do While True
			MREV_StartDownloading.WaitOne() 'Waits for a signal to proceed (Never ends, sleeps this program thread until signalled)
			MREV_StartDownloading.Reset() 'Resets the signal to off so that the next WaitOne Will cause the program to wait again
			DownloadInProgress = True
			AddStatusText("Starting download and install of updates", "#008000")
			'tell the user what is going on
			WriteMon(ELogType.Info, "HomeSeer Updater", "Starting download of updates")
			' Progress denominator. A single part counts as 2, so the bar shows 50 while it runs
			' instead of jumping to 100. With 4 parts the bar shows 25, 50, 75 and 100 as each
			' part starts, then 100 again after the pass.
			hpa_uBound = DownloadParts.Count
			If hpa_uBound = 1 Then
				hpa_uBound = 2
			End If
			hpa_bar_ctr = 1
			Try
				SyncLock DownloadPartsLock
					For Each dp As DownloadPart In DownloadParts
						'Update the progress bar
						ProgressBarValue = CInt((100 / hpa_uBound) * hpa_bar_ctr)
						ProgressBarValueValid = True
						ShutDownThisPass = False
						If DownloadInProgress = False Then
							WriteMon(ELogType.Warning, "HomeSeer Updater", "Downloading of updates has been cancelled")
							AddStatusText("Warning, Downloading of updates has been cancelled", "#D58000") : Exit For
						End If
						If dp.update.Trim <> "" Then
							install_info = Split(dp.update, ",")
							' A line with fewer than 13 fields throws here, and the outer Catch
							' ends the whole pass.
							If install_info(Part_Entry.Reg_Name).Trim = "" Then
								WriteMon(ELogType.Warning, "HomeSeer Updater", "Update is not configured properly in updater.txt file, missing interface name.")
							End If
							' ShutDownThisPass records that the plugin was stopped, so it is
							' re-initialised after this part whether or not the download and
							' install worked.
							If gHSPI.PluginIsLoaded(install_info(Part_Entry.Reg_Name).Trim, "") Then
								WriteMon(ELogType.Warning, "HomeSeer Updater", "Plugin is loaded, unloading before updating.")
								gHSPI.ShutdownPluginAndDisable(install_info(Part_Entry.Reg_Name).Trim, "")
								ShutDownThisPass = True
							End If
							WriteMon(ELogType.Info, "HomeSeer Updater", "Downloading update: " & install_info(0).Trim)
							AddStatusText("Downloading update: " & install_info(0).Trim, "#000080")
							If DownloadUpdate(dp.update) = True Then
								WriteMon(ELogType.Info, "HomeSeer Updater", "Installing package " & install_info(0).Trim)
								AddStatusText("Installing package " & install_info(0).Trim, "#008000")
								If UpdateSingleComponent(dp.update) = False Then
									WriteMon(ELogType.Error, "HomeSeer Updater", "Install/Update of package " & install_info(0).Trim & " failed.")
									AddStatusText("Install/Update of package " & install_info(0).Trim & " failed.", "#008000")
								Else
									WriteMon(ELogType.Info, "HomeSeer Updater", "Install/Update of package " & install_info(0).Trim & " was successful.")
									AddStatusText("Install/Update of package " & install_info(0).Trim & " was successful.", "#008000")
								End If
								Dim ULine As Web_UI_Util.clsUpdaterLine = Nothing
								' Re-renders the updater row using the key captured when the part
								' was queued; when the lookup gives Nothing, the refresh is
								' skipped.
								ULine = colUpdaterLines.Item(dp.ULineKey)
								If ULine IsNot Nothing Then
									SyncLock DivsToUpdate
										DivsToUpdate.Add("ULine_" & ULine.Key, BuildUpdaterPage_Render_Control_Line_Checkbox(ULine.Key, ULine.LineSource, ULine.rcol) & BuildUpdaterPage_Render_Name(ULine.LineSource, ULine.rcol) & ULine.RestOfLine & vbNewLine)
									End SyncLock
								End If
							Else
								' Only download failures are carried to the next pass.
								MyDownloadParts.Add(dp)
							End If
							' Interfaces are rescanned after each part, including parts whose
							' download failed.
							gHSPI.FindInterfaces(True)
							If ShutDownThisPass Then
								WriteMon(ELogType.Info, "HomeSeer Updater", "Re-initializing plugin after update.")
								gHSPI.InitSingleIOPlugin(install_info(Part_Entry.Reg_Name).Trim, "")
							End If
						End If
						hpa_bar_ctr += 1
					Next
				End SyncLock
			Catch ex As Exception
				' Any exception ends the loop over parts but still falls through to the clean-up
				' below.
				WriteMon(ELogType.Warning, "HomeSeer Updater", "When attemtping to download and unstall updates, you may re-try the operation. " & ex.Message)
			End Try
			ProgressBarValue = 100
			ProgressBarValueValid = True
			SyncLock DownloadPartsLock
				' With no failed downloads the queue is emptied and every row's pending flag is
				' cleared. The Refresh flags tell the page to rebuild its tables.
				If MyDownloadParts.Count < 1 Then
					'Download has completed sucessfully
					DownloadParts.Clear()
					'set downloading_pending = FALSE
					'check box = FALSE
					ResetDownloadPendings(True)
					RefreshPendingDownloadTable = True
					RefeshInstalledInterfacesTable = True
					RefreshUpdater = True
				Else
					'keep all untill they install correctly 
					DownloadParts.Clear()
					' The queue is rebuilt from the failed parts only, with CRLF and tabs stripped
					' from each line. Each row's pending flag is then recomputed from that queue.
					Try
						For Each p_dp As DownloadPart In MyDownloadParts
							If StringIsNullOrEmpty(p_dp.update) Then Continue For
							'this removes the extra blank lines left by older updater.txt files
							p_dp.update = p_dp.update.Replace(vbNewLine, "").Replace(vbTab, "")
							DownloadParts.Add(p_dp)
						Next
					Catch ex As Exception
					End Try
					'keep checkbox set to true
					MyDownloadParts.Clear()
					ResetDownloadPendings(False)
				End If
			End SyncLock
			DownloadInProgress = False
		Loop
	End Sub
	''' <summary>
	''' AllFalse clears the pending flag on every row. Otherwise each row's flag is set from
	''' IsDownloadPending on the first field of its LineSource. Rows, sources, keys or names that
	''' are Nothing or empty are skipped, and a missing or empty colUpdaterLines returns at once.
	''' </summary>
	Private Sub ResetDownloadPendings(ByVal AllFalse As Boolean)
		Dim ULine As Web_UI_Util.clsUpdaterLine = Nothing
		If colUpdaterLines Is Nothing Then Exit Sub 'THis happens when the updater window is not open
		If colUpdaterLines.Count < 1 Then Exit Sub 'THis happens when the updater window is not open
		For i As Integer = 0 To colUpdaterLines.Count - 1
			ULine = colUpdaterLines.GetByIndex(i)
			If ULine Is Nothing Then 'this should never happen, but it does sometimes
				Continue For
			End If
			If AllFalse Then
				ULine.IsDownloadPending = False
			Else
				If ULine.LineSource Is Nothing Then 'this should never happen, but it does sometimes
					Continue For
				End If
				If StringIsNullOrEmpty(ULine.Key) Then
					Continue For
				End If
				If StringIsNullOrEmpty(ULine.LineSource(0)) Then
					Continue For
				End If
				ULine.IsDownloadPending = IsDownloadPending(ULine.LineSource(0))
			End If

		Next

	End Sub


	''' <summary>
	''' Fetches the part's package into Updates3\Zips and returns True on success. When FTP_Host is
	''' the word local, nothing is fetched and True is returned, so the package must already be in
	''' Zips.
	''' </summary>
	Friend Function DownloadUpdate(ByVal item As String) As Boolean

		Dim e As String = ""
		DownloadUpdate = False
		Dim inst() As String

		inst = Split(item, ",")
		If inst(Part_Entry.FTP_Host) = "local" Then
			WriteMon(ELogType.Warning, "HomeSeer Updater", "Using local file: " & inst(Part_Entry.FTP_File))
			AddStatusText("Using local file: " & inst(Part_Entry.FTP_File), "#FF0000")
			DownloadUpdate = True
			Exit Function
		End If

		Dim hfileurl As String = GetDownloadURL(inst(Part_Entry.FTP_File).Trim, inst(Part_Entry.FTP_Host).Trim, inst(Part_Entry.FTP_Path).Trim)
		Dim hfilename As String = ""
		' Local file name: a leading slash or backslash is removed, a value starting with http:
		' keeps only its last path component, and any other value is used as is. For example,
		' "/a.zip" and a URL ending in /pkg/a.zip both save as Zips\a.zip.
		If inst(Part_Entry.FTP_File).Trim.StartsWith("/") Or inst(Part_Entry.FTP_File).Trim.StartsWith("\") Then
			hfilename = gExePath & "\Updates3\Zips\" & Mid(inst(Part_Entry.FTP_File).Trim, 2)
		Else
			If inst(Part_Entry.FTP_File).ToLower.StartsWith("http:") Then
				hfilename = gExePath & "\Updates3\Zips\" & Path.GetFileName(inst(Part_Entry.FTP_File).Trim)
			Else
				hfilename = gExePath & "\Updates3\Zips\" & inst(Part_Entry.FTP_File).Trim
			End If
		End If

		Try
			Dim wc As New WebClient()
			' DownloadFile writes the target directly. Any failure, such as an unreachable host or
			' a missing Zips folder, lands in the Catch and makes the function return False.
			wc.DownloadFile(hfileurl, (FixPath(hfilename)))
		Catch ex As Exception
			WriteMon(ELogType.Error, "HomeSeer Updater", "Error downloading package " & inst(Part_Entry.Filename).Trim & ":" & ex.Message)
			e = "error"
		End Try
		If e = "" Then
			WriteMon(ELogType.Info, "HomeSeer Updater", "Update " & inst(Part_Entry.Filename).Trim & " downloaded successfully")
			AddStatusText("Update " & inst(Part_Entry.Filename).Trim & " downloaded successfully", "#008000")
		Else
			WriteMon(ELogType.Error, "HomeSeer Updater", "Error saving the downloaded file: " & e)
			AddStatusText("Error saving the downloaded file: " & e, "#FF0000")
			DownloadUpdate = False
			Exit Function
		End If
		DownloadUpdate = True

	End Function

	'Download a file from the URL
	Public Function UpdaterGetURL(ByVal host_str As String, ByVal page As String, ByVal strip_tags As Boolean, ByVal port As Integer, Optional ByVal UTF8 As Boolean = False) As String

		' Blocks the calling thread until GetURLHelper sets done, pumping Windows Forms messages
		' and sleeping 10 ms between checks; the loop has no limit of its own. Returns whatever
		' the helper left in rval.
		Dim uh As New Global_Utils.GetURLHelper
		Dim ret_str As String = ""

		uh.host_str = host_str
		uh.page = page
		uh.strip_tags = strip_tags
		uh.port = port
		uh.UTF8 = UTF8
		uh.GetURL()

		Do
			Application.DoEvents() : Thread.Sleep(10)
		Loop While uh.done = False

		ret_str = uh.rval

		uh = Nothing

		Return ret_str

	End Function

	' Download the updates file to the disk
	Friend Function GetUpdatesFile(ByVal save_path As String) As String

		' The file name comes from the updatesfilename setting (default updater.txt), and the
		' request carries the license ID and EXEVersion. HTTPS is tried first. HTTP is tried when
		' that result is empty or lacks the marker text checked below, and the HTTP result is
		' accepted without that check.
		Dim wc As New WebClient()
		Dim res As String = ""
		Dim oFile As String = ""
		Dim upf = GetSettingWithFile("", "Settings", "updatesfilename", "updater.txt", "")

		Try
			oFile = wc.DownloadString("https://control.updates.example/updates3/" & upf & "?lic=" & clsRegister.GetLicenseID("hs4").ToString() & "&ver=" & EXEVersion)
		Catch ex As Exception
			oFile = ""
		End Try

		If oFile = "" Or oFile.Contains("HomeSeer Updates File") = False Then
			Try
				oFile = wc.DownloadString("http://control.updates.example/updates3/" & upf & "?lic=" & clsRegister.GetLicenseID("hs4").ToString() & "&ver=" & EXEVersion)
			Catch ex As Exception
				oFile = ""
			End Try
		End If

		' Returns "Unable to access server" when both attempts give nothing, the server's own text
		' when it starts with ERROR, and an empty string once UpdaterData holds the file.
		If oFile = "" Then
			Return "Unable to access server"
		End If
		If Left(oFile, 5) = "ERROR" Then
			Return oFile
		End If

		UpdaterData = oFile

		' Makes sure the stored text ends in CRLF.
		If Right(UpdaterData, 2) <> vbNewLine Then UpdaterData = UpdaterData & vbNewLine

		Return ""

	End Function

	'Save a text file to the disk
	Private Function SaveToFile(ByVal fname As String, ByVal data As String) As String
		' Clears attributes such as read-only on an existing file so WriteAllText can overwrite
		' it. Returns an empty string or the exception message.
		Try
			fname = FixPath(fname)
			'Save the updates file
			If File.Exists(fname) Then File.SetAttributes(fname, FileAttributes.Normal)

			File.WriteAllText(fname, data)
		Catch ex As Exception
			Return ex.Message
		End Try
		Return ""
	End Function
	''' <summary>
	''' Extracts every entry of a zip with SharpZipLib's ZipInputStream. Returns an empty string, or
	''' an error message that is also posted to the status text. An empty destination means the
	''' zip's own folder; one starting with "." or lacking ":\" is relative to that folder; anything
	''' else is absolute.
	''' </summary>
	Friend Function UpdaterUnZipFile(ByVal filename As String, Optional ByVal destination As String = "", Optional ByVal IgnoreZipDirs As Boolean = False, Optional ByVal OverWrite As Boolean = False, Optional ByVal password As String = "") As String

		Dim FDir As String = ""
		Dim DDir As String = ""
		Dim FName As String = ""
		Dim zin As ICSharpCode.SharpZipLib.Zip.ZipInputStream
		Dim zen As ICSharpCode.SharpZipLib.Zip.ZipEntry
		Dim fout As BinaryWriter
		Dim Size As Integer = 2048
		' An upper bound of 2048 gives a 2049-byte buffer, and reads use data.Length.
		Dim data(2048) As Byte

		If My.Computer.FileSystem.FileExists(filename) = False Then
			AddStatusText("Bad filename of " & filename & " passed to UnZip function.", "#FF0000")
			Return "Bad filename of " & filename & " passed to UnZip function."
		End If

		Try
			FDir = Path.GetDirectoryName(filename)

			If destination.Trim = "" Then
				DDir = FDir
			Else
				If Left(destination.Trim, 1) = "." Then
					If Right(destination.Trim, 1) = "\" Then
						' GetDirectoryName of a path ending in a backslash returns that path
						' without it, so appending "\" keeps the last name in the destination. For
						' example, a zip in C:\U\W with destination sub gives C:\U\W\sub.
						DDir = Path.GetDirectoryName(FDir & "\" & destination.Trim)
					Else
						DDir = Path.GetDirectoryName(FDir & "\" & destination.Trim & "\")
					End If

				ElseIf InStr(destination, ":\") = 0 Then
					If Right(destination.Trim, 1) = "\" Then
						DDir = Path.GetDirectoryName(FDir & "\" & destination.Trim)
					Else
						DDir = Path.GetDirectoryName(FDir & "\" & destination.Trim & "\")
					End If

				Else
					If Right(destination.Trim, 1) = "\" Then
						DDir = Path.GetDirectoryName(destination.Trim)
					Else
						DDir = Path.GetDirectoryName(destination.Trim & "\")
					End If
				End If
			End If
		Catch ex As Exception
			AddStatusText("Error establishing destination directory. FDir and DDir are " & FDir & ", " & DDir & ", and result is " & ex.Message, "#FF0000")
			Return "Error establishing destination directory. FDir and DDir are " & FDir & ", " & DDir & ", and result is " & ex.Message
		End Try

		Try
			If Directory.Exists(DDir) = False Then _
																Directory.CreateDirectory(DDir)
		Catch ex As Exception
			AddStatusText("Error creating output directory (" & DDir & ") for UnZip function: " & ex.Message, "#FF0000")
			Return "Error creating output directory (" & DDir & ") for UnZip function: " & ex.Message
		End Try

		' From here on DDir ends in a backslash, so entry folders can be appended directly.
		If Right(DDir, 1) <> "\" Then _
														DDir = DDir & "\"

		Try
			zin = New ICSharpCode.SharpZipLib.Zip.ZipInputStream(File.OpenRead(filename))
		Catch ex As Exception
			AddStatusText("Error setting up input stream for " & filename & ", " & ex.Message, "#FF0000")
			Return "Error setting up input stream for " & filename & ", " & ex.Message
		End Try

		Try
			If password <> "" Then
				zin.Password = password
			End If
		Catch ex As Exception
			AddStatusText("Error setting password for zip, " & ex.Message, "#FF0000")
			Return "Error setting password for zip, " & ex.Message
		End Try

		Try
			'get the first entry in zin
			zen = zin.GetNextEntry()

			Do Until zen Is Nothing

				' IgnoreZipDirs flattens the archive, writing every entry straight into DDir;
				' otherwise the entry's folder is recreated under DDir.
				If IgnoreZipDirs = True Then
					FDir = ""
				Else
					FDir = Path.GetDirectoryName(zen.Name)
				End If

				FName = Path.GetFileName(zen.Name)

				If Not Directory.Exists(DDir & FDir) Then
					Try
						Directory.CreateDirectory(DDir & FDir)
					Catch ex As Exception
						zin.Close()
						AddStatusText("Error creating zip file output directory (" & DDir & FDir & "), " & ex.Message, "#FF0000")
						Return "Error creating zip file output directory (" & DDir & FDir & "), " & ex.Message
					End Try
				End If

				' Folder entries, entries without a file name, and thumbs.db in any letter case
				' are skipped.
				If FName = "" Or zen.IsDirectory = True OrElse LCase(FName) = "thumbs.db" Then

				Else

					Try
						' An existing file is left untouched unless OverWrite is True; GoTo jumps
						' straight to reading the next entry.
						If My.Computer.FileSystem.FileExists(DDir & FDir & "\" & FName) Then
							If OverWrite = True Then
								fout = New BinaryWriter(File.Create(DDir & FDir & "\" & FName))
							Else
								GoTo next_entry
							End If
						Else
							fout = New BinaryWriter(File.Create(DDir & FDir & "\" & FName))
						End If
					Catch ex As Exception
						zin.Close()
						AddStatusText("Error creating zip output file (" & DDir & FDir & "\" & FName & "), " & ex.Message, "#FF0000")
						Return "Error creating zip output file (" & DDir & FDir & "\" & FName & "), " & ex.Message
					End Try

					Size = 2048
					Dim bytes As Long = 0
					Try
						' Copies in buffer-sized chunks until Read returns 0, which marks the end
						' of the entry.
						Do
							Try
								Size = zin.Read(data, 0, data.Length)
							Catch ex As Exception
								zin.Close()
								AddStatusText("Zip Read exception: " & ex.Message, "#FF0000")
								Return "Zip Read exception: " & ex.Message
							End Try

							bytes = bytes + Size
							If Size > 0 Then
								fout.Write(data, 0, Size)
							Else
								Exit Do
							End If
						Loop
						fout.Close()
					Catch ex3 As Exception
						AddStatusText("Error processing file " & zen.Name & ", size is " & Size.ToString & ", and error is " & ex3.Message, "#FF0000")
						Return "Error processing file " & zen.Name & ", size is " & Size.ToString & ", and error is " & ex3.Message
					End Try

					Try
						Dim fInfo As New System.IO.FileInfo(DDir & FDir & "\" & FName)
						' Both timestamps are set to the date stored in the zip entry.
						fInfo.LastWriteTime = zen.DateTime
						fInfo.CreationTime = zen.DateTime
					Catch ex As Exception
						AddStatusText("Error setting creation date for file '" & zen.Name & "', error is " & ex.Message, "#FF0000")
						Return "Error setting creation date for file '" & zen.Name & "', error is " & ex.Message
					End Try

				End If
next_entry:
				Try
					zen = zin.GetNextEntry()
				Catch ex As Exception
					AddStatusText("Error in UnZipFile: " & ex.Message, "#FF0000")
					Return "Error in UnZipFile: " & ex.Message
				End Try

			Loop
		Catch ex2 As Exception
			AddStatusText("Error unzipping " & filename & ", " & ex2.Message, "#FF0000")
			Return "Error unzipping " & filename & ", " & ex2.Message
		End Try

		zin.Close()

		Return ""
	End Function
	''' <summary>
	''' Opens the file with VB file I/O in Binary mode after clearing attributes on an existing
	''' file. Returns an empty string or the exception message.
	''' </summary>
	Private Function SaveToFileByte(ByVal fname As String, ByVal data() As Byte) As String
		fname = FixPath(fname)
		Try
			Dim fhandle As Integer = FreeFile()

			If My.Computer.FileSystem.FileExists(fname) Then File.SetAttributes(fname, FileAttributes.Normal)
			FileOpen(fhandle, fname, OpenMode.Binary, OpenAccess.Write)
			FilePut(fhandle, data)
			FileClose(fhandle)
		Catch ex As Exception
			Return ex.Message
		End Try

		Return ""

	End Function

	'Append a string to a file.
	Public Function AppendToFile(ByVal fname As String, ByVal data As String) As String

		' Append mode creates the file when it is missing. Print adds no line break, which is why
		' callers put vbNewLine before each entry. Returns an empty string or the exception
		' message.
		Dim fhandle As Integer

		Try
			fhandle = FreeFile()
			If My.Computer.FileSystem.FileExists(fname) Then File.SetAttributes(fname, FileAttributes.Normal)
			FileOpen(fhandle, fname, OpenMode.Append)
			Print(fhandle, data)
			FileClose(fhandle)
		Catch ex As Exception
			FileClose(fhandle)
			Return ex.Message
		End Try

		Return ""

	End Function
	Public Function GetDownloadURL(ByVal fname As String, ByVal fhost As String, ByVal fpath As String) As String
		On Error Resume Next
		If fname.ToLower.StartsWith("http:") Then
			Return fname
		End If
		If fhost.ToLower.StartsWith("http:") Then
			If fpath.Trim = "" Then
				' With no path, one separator is kept between host and file, so a trailing host
				' slash and a leading file slash do not double up. For example, a host ending in /
				' with file "/a.zip" gives the host followed by a.zip.
				If fhost.Trim.EndsWith("\") Or fhost.Trim.EndsWith("/") Then
					If fname.Trim.StartsWith("/") Or fname.Trim.StartsWith("\") Then
						Return fhost.Trim & Mid(fname.Trim, 2)
					Else
						Return fhost.Trim & fname.Trim
					End If
				Else
					If fname.Trim.StartsWith("/") Or fname.Trim.StartsWith("\") Then
						Return fhost.Trim & fname.Trim
					Else
						Return fhost.Trim & "/" & fname.Trim
					End If
				End If
			Else
				Dim ttext As String = fhost.Trim & fpath.Trim & fname.Trim
				ttext = Replace(ttext, "//", "/")
				ttext = Replace(ttext, "\\", "\", 2)
				ttext = Replace(ttext, "\/", "\")
				ttext = Replace(ttext, "/\", "\")
				Return ttext
			End If
		End If
		If fhost.Trim.Length > 0 Then
			fhost = "http://" & fhost
		Else
			fhost = "http://files.updates.example"
		End If

		' A path with a leading slash after a host that ends with one loses that slash; a path
		' without one gets a slash added to the host.
		If fpath.Trim.Length > 0 Then
			If fpath.Trim.StartsWith("/") Or fpath.Trim.StartsWith("\") Then
				If fhost.Trim.Length > 0 Then
					If fhost.Trim.EndsWith("/") Or fhost.Trim.EndsWith("\") Then
						fpath = Mid(fpath.Trim, 2)
					End If
				End If
			Else
				If fhost.Trim.EndsWith("/") Or fhost.Trim.EndsWith("\") Then

				Else
					fhost = fhost.Trim & "/"
				End If
			End If
		End If
		' The same rule applies to the file name against the path, or against the host when there
		' is no path.
		If fname.Trim.Length > 0 Then
			If fname.Trim.StartsWith("/") Or fname.Trim.StartsWith("\") Then
				If fpath.Trim.Length > 0 Then
					If fpath.Trim.EndsWith("/") Or fpath.Trim.EndsWith("\") Then
						fname = Mid(fname.Trim, 2)
					End If
				End If
			Else
				If fpath.Trim.Length > 0 Then
					If fpath.Trim.EndsWith("/") Or fpath.Trim.EndsWith("\") Then

					Else
						fpath = fpath.Trim & "/"
					End If
				Else
					If fhost.Trim.EndsWith("/") Or fhost.Trim.EndsWith("\") Then

					Else
						fhost = fhost.Trim & "/"
					End If
				End If
			End If
		End If

		Return fhost.Trim & fpath.Trim & fname.Trim
	End Function
	''' <summary>
	''' Creates destdir under gExePath and returns True when it exists or was created. When destdir
	''' contains gExePath, that prefix is cut off first, e.g. gExePath C:\App with C:\App\Html\x
	''' gives Html\x. A relative Html becomes C:\App\Html. Failures are logged and give False.
	''' </summary>
	Public Function MyMkDir(ByVal destdir As String) As Boolean

		Dim tDirectory As String = ""

		If InStr(LCase(destdir), LCase(gExePath)) > 0 Then tDirectory = Right(destdir, Len(destdir) - Len(gExePath)) Else tDirectory = destdir

		If Left(tDirectory, 1) = "\" Then tDirectory = Right(tDirectory, Len(tDirectory) - 1)

		If Not Directory.Exists(FixPath(gExePath & "\" & tDirectory)) Then
			Try
				Directory.CreateDirectory(FixPath(gExePath & "\" & tDirectory))
				Return True
			Catch ex As Exception
				WriteMon(ELogType.Error, "HomeSeer Updater", "Unable to create directory " & gExePath & "\" & tDirectory & " :" & ex.Message)
				AddStatusText("Error, unable to create directory " & gExePath & "\" & tDirectory & " :" & ex.Message, "#FF0000")
				Return False
			End Try
		Else
			Return True
		End If
	End Function

	'Setup uninstallation of current component
	Public Function UpdateSingleComponent(ByVal update_item As String) As Boolean

		' Installs one downloaded part. It copies the zip from Updates3\Zips into a work folder,
		' extracts it there flat, runs InstallFiles on its install.txt, then deletes both zip
		' copies. The work folder name is Name and Version joined with no separator, e.g. MyPlug
		' and 1.2 give Updates3\MyPlug1.2. Any failed step returns False and leaves the zip in
		' Zips.
		Dim wdir As String = ""
		Dim fn As String = ""
		Dim inst() As String

		inst = Split(update_item, ",")
		fn = inst(Part_Entry.FTP_File).Trim
		wdir = gExePath & "\Updates3\" & inst(Part_Entry.Name).Trim & inst(Part_Entry.Version).Trim
		If Not Directory.Exists(FixPath(gExePath & "\Updates3\" & inst(Part_Entry.Name).Trim & inst(Part_Entry.Version).Trim)) Then
			Try
				Directory.CreateDirectory(FixPath(gExePath & "\Updates3\" & inst(Part_Entry.Name).Trim & inst(Part_Entry.Version).Trim))
			Catch ex As Exception
				WriteMon(ELogType.Error, "HomeSeer Updater", "Unable to create directory: " & wdir & " :" & ex.Message)
				AddStatusText("Unable to create directory: " & wdir & " :" & ex.Message, "#FF0000")
				Return False
			End Try
		End If
		Try
			' A stale copy from an earlier attempt is removed before copying.
			If My.Computer.FileSystem.FileExists(FixPath(wdir & "\" & fn)) Then _
			   File.Delete(FixPath(wdir & "\" & fn))
			If Not My.Computer.FileSystem.FileExists(FixPath(gExePath & "\Updates3\Zips\" & fn)) Then
				WriteMon(ELogType.Error, "HomeSeer Updater", "Installation of package " & inst(Part_Entry.Name).Trim & " failed.  The installation file '" & fn & "' does not exist.  Please retry download.")
				AddStatusText("Installation of package " & inst(Part_Entry.Name).Trim & " failed.  The installation file '" & fn & "' does not exist.  Please retry download.", "#FF0000")
				Return False
			End If
			FileCopy(FixPath(gExePath & "\Updates3\Zips\" & fn), FixPath(wdir & "\" & fn))
		Catch ex As Exception
			WriteMon(ELogType.Error, "HomeSeer Updater", "Unable to copy ZIP file " & fn & " :" & ex.Message)
			AddStatusText("Unable to copy ZIP file " & fn & " :" & ex.Message, "#FF0000")
			Return False
		End Try

		Try
			' Only an exception from this call counts as an unzip failure here.
			Zip.Updater_UnZipFile(FixPath(wdir & "\" & fn), "", True, True, "")
		Catch ex As Exception
			WriteMon(ELogType.Error, "HomeSeer Updater", "Unzipping package: " & fn & " :" & ex.Message)
			AddStatusText("Unzipping package: " & fn & " :" & ex.Message, "#FF0000")
			Return False
		End Try

		' A non-empty result fails the part and leaves both zip copies and the work folder in
		' place.
		Dim ret As String = InstallFiles(wdir)

		If Not String.IsNullOrEmpty(ret) Then
			WriteMon(ELogType.Error, "HomeSeer Updater", "Installation of package " & inst(Part_Entry.Name).Trim & " failed. Try disabling the plugin first, then re-try the update.")
			AddStatusText("Installation of package " & inst(Part_Entry.Name).Trim & " failed. Try disabling the plugin first, then re-try the update.", "#D58000")
			Return False
		Else
			Try
				' Deleting the zips is best effort; a failure here does not change the result.
				File.Delete(FixPath(gExePath & "\Updates3\Zips\" & fn))
				File.Delete(FixPath(wdir & "\" & fn))
			Catch ex As Exception

			End Try
			If inst(Part_Entry.Update_Type).Trim = PART_TYPE_SCRIPT Or inst(Part_Entry.Update_Type).Trim = PART_TYPE_OTHER Then UpdateScriptsVersion(inst(Part_Entry.Name).Trim, inst(Part_Entry.Version).Trim)
		End If
		Return True

	End Function

	''' <summary>
	''' Rewrites Updates3\ScriptVersions.txt with sName set to sVer. A missing or empty file just
	''' gets the new entry appended. Otherwise the file is deleted and every valid name||version
	''' line is appended again, the matching one with sVer. If no line matched, the entry is added
	''' at the end. Blank lines and lines without || are dropped. For example, A||1 and B||2 with B
	''' set to 3 become a blank line, A||1, B||3.
	''' </summary>
	Private Sub UpdateScriptsVersion(ByVal sName As String, ByVal sVer As String)

		Dim fVers As String = ""
		Dim strErrors As String = ""

		Dim FileLines() As String
		Dim subLine() As String
		Dim ichar As Int16

		Dim bFound As Boolean = False

		On Error Resume Next

		fVers = GetFile(FixPath(gExePath & "\Updates3\ScriptVersions.txt"))

		If fVers = "" Then
			strErrors = AppendToFile(FixPath(gExePath & "\Updates3\ScriptVersions.txt"), vbNewLine & sName & "||" & sVer)
		Else
			File.Delete(FixPath(gExePath & "\Updates3\ScriptVersions.txt"))
			FileLines = Split(fVers, vbNewLine)

			For ichar = 0 To UBound(FileLines)
				If FileLines(ichar).Trim <> "" Then   '*** need to skip empty strings
					If InStr(FileLines(ichar), "||") > 0 Then  '*** need to skip lines that do not include the delimiter
						subLine = Split(FileLines(ichar).Trim, "||")

						If subLine(0) = sName Then
							strErrors = AppendToFile(FixPath(gExePath & "\Updates3\ScriptVersions.txt"), vbNewLine & subLine(0) & "||" & sVer)
							bFound = True
						Else
							strErrors = AppendToFile(FixPath(gExePath & "\Updates3\ScriptVersions.txt"), vbNewLine & FileLines(ichar))
						End If
					End If
				End If
			Next

			If Not bFound Then
				strErrors = AppendToFile(FixPath(gExePath & "\Updates3\ScriptVersions.txt"), vbNewLine & sName & "||" & sVer)
			End If
		End If
	End Sub

	''' <summary>
	''' Runs the install.txt script in wdir and returns an empty string on success, or the message
	''' that stopped it. Each instruction is comma-separated. Field 0 is a source file or argument.
	''' Field 1 is a command, optionally followed by a backslash and a destination subfolder under
	''' gExePath. Field 2 holds PROD_ flags or a further argument. Commands run in file order, and
	''' the first fatal one returns at once, leaving earlier steps done.
	''' </summary>
	Public Function InstallFiles(ByRef wdir As String) As String
		Dim instruction_collection As New Collection
		Dim sfile As String
		Dim dfile As String
		Dim DestFileName As String = ""
		Dim dest_dir As String
		Dim app As String = ""
		Dim pos As Short
		Dim sdir As Integer
		Dim cmd As String = ""
		Dim idCtr As Short
		Dim iBlock As Boolean
		Dim itmp As Short
		Dim idx1 As Short
		Dim seckey As String
		Dim secval As String
		Dim stmp As String
		Dim sArg As String
		Dim iEXE As Boolean
		Dim fvalid As Boolean
		Dim fattr As Int16
		Dim arr_ln() As String
		Dim curr_VI As String = ""
		Dim curr_VIparts() As String
		Dim min_VIparts() As String
		Dim block_dir As String = ""
		Dim inidir As String = ""
		Dim ignore_Destination_file_copy_errors As Boolean = False
		Dim current_line As String = ""
		Dim cfg_line As String = ""

		Try
			'find and fill an array with entire contents of the file
			cmd = GetFile(FixPath(wdir & "\install.txt"))
			If cmd = "" Then
				cfg_line = "Unable to open install.txt file for update " & wdir
				WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
				AddStatusText(cfg_line, "#FF0000")
				Return cfg_line
			End If
			' Lines must be CRLF-separated; text with bare LF line ends would arrive as one line.
			Dim olsplit() As String = Split(cmd, vbNewLine)

			'this section will set up a collection for the updater commands to be processed in the correct order
			For idCtr = 0 To UBound(olsplit)
				' Only lines with a comma, or starting with ":" after trimming, count as
				' instructions; blank and free-text lines are dropped.
				If InStr(olsplit(idCtr), ",") > 0 Or olsplit(idCtr).Trim.StartsWith(":") Then
					instruction_collection.Add(olsplit(idCtr))
				End If
			Next
			'process array
			For idCtr = 1 To instruction_collection.Count
				' Collection indexes start at 1.
				current_line = CStr(instruction_collection(idCtr))
				arr_ln = Split(CStr(instruction_collection(idCtr)), ",")
				If Left(arr_ln(0), 1) = ":" Then
					' While a block is being skipped, only a label matching block_dir, ignoring
					' case, ends it, e.g. block_dir X64 ends at :x64.
					If iBlock = True Then
						If block_dir.Trim.ToUpper = Mid(arr_ln(0).Trim, 2).ToUpper Then iBlock = False
					End If
				Else
					If iBlock = True Then Continue For
					sfile = arr_ln(0)
					' Val reads the leading number of field 2, e.g. "16" gives 16, and text
					' without a leading number gives 0.
					sdir = Val(arr_ln(2))
					dfile = FixPath(wdir & "\" & sfile) 'Source
					' Field 1 ".\bin" gives command "." and dest_dir "bin\"; "[UNZIP]" gives
					' command [UNZIP] and an empty dest_dir.
					pos = InStr(1, arr_ln(1), "\", CompareMethod.Binary)
					If pos = 0 Then
						app = arr_ln(1)
						dest_dir = ""
					Else
						app = Mid(arr_ln(1), 1, pos - 1)
						dest_dir = Mid(arr_ln(1), pos + 1) & "\"
					End If
					'*************************
					' Updater Section
					'*************************
					Select Case app
						' Sets ignore_Destination_file_copy_errors for later [LOCALCOPY] steps,
						' from field 0, or from field 2 when field 0 is empty. Only TRUE, in any
						' letter case, turns it on; any other value turns it off.
						Case "[LOCALCOPYNONFATAL]"
							If arr_ln(2) Is Nothing Then
								If UBound(arr_ln) >= 2 Then
									arr_ln(2) = ""
								End If
							End If
							If arr_ln(0) IsNot Nothing Then
								If arr_ln(0).Trim <> "" Then
									Select Case arr_ln(0).Trim.ToUpper
										Case "TRUE"
											ignore_Destination_file_copy_errors = True
										Case "FALSE"
											ignore_Destination_file_copy_errors = False
										Case Else
											ignore_Destination_file_copy_errors = False
									End Select
								Else
									Dim tStr As String = arr_ln(2).Trim.ToUpper
									Select Case tStr
										Case "TRUE"
											ignore_Destination_file_copy_errors = True
										Case "FALSE"
											ignore_Destination_file_copy_errors = False
										Case Else
											ignore_Destination_file_copy_errors = False
									End Select
								End If
							Else
								Dim tStr1 As String = arr_ln(2).Trim.ToUpper
								Select Case tStr1
									Case "TRUE"
										ignore_Destination_file_copy_errors = True
									Case "FALSE"
										ignore_Destination_file_copy_errors = False
									Case Else
										ignore_Destination_file_copy_errors = False
								End Select
							End If

						' Compares the required version in field 2 with the file version of the
						' console executable in gExePath. Both must contain at least four dotted
						' parts, e.g. 3.0.0 is rejected. The install stops when
						' CompareFileVersion(required, current) is positive.
						Case "[CHECKVERSION]"
							curr_VI = GetVersionInfo(FixPath(gExePath & "\HSConsole.exe"))
							If InStr(curr_VI, ".") = 0 Then
								cfg_line = "HomeSeer version is invalid - cannot proceed: " & curr_VI
								WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
								AddStatusText(cfg_line, "#FF0000")
								Return cfg_line
							End If
							curr_VIparts = Split(curr_VI, ".")
							If InStr(arr_ln(2), ".") = 0 Then
								cfg_line = "Invalid comparison version provided for CHECKVERSION (" & arr_ln(2) & ") Cannot continue."
								WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
								AddStatusText(cfg_line, "#FF0000")
								Return cfg_line
							End If
							min_VIparts = Split(arr_ln(2), ".")
							idx1 = UBound(curr_VIparts)
							If idx1 < 3 Then
								cfg_line = "Invalid HomeSeer file version information. (Less than 3 decimals)  Cannot continue."
								WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
								AddStatusText(cfg_line, "#FF0000")
								Return cfg_line
							End If
							idx1 = UBound(min_VIparts)
							If idx1 < 3 Then
								cfg_line = "Invalid check version information. (Less than 3 decimals)  Cannot continue."
								WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
								AddStatusText(cfg_line, "#FF0000")
								Return cfg_line
							End If
							If CompareFileVersion(arr_ln(2), curr_VI) > 0 Then
								cfg_line = "This package requires version " & arr_ln(2) & " of HomeSeer, and you have version " & curr_VI & " so the installation will not continue. Please update your system through Setup, General tab."
								WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
								AddStatusText(cfg_line, "#D58000")
								Return cfg_line
							End If

						' No prompt is shown. An empty field 2 is logged as invalid, otherwise the
						' command is only logged, and the install continues either way.
						Case "[ASK]", "[ASKN]", "[ASKY]"
							If arr_ln(2).Trim.Length = 0 Then
								WriteMon(ELogType.Error, "HomeSeer Updater", "Invalid ASK statement in install.txt.")
								AddStatusText("ERROR: Invalid ASK statement in install.txt.", "#FF0000")
							Else
								WriteMon(ELogType.Warning, "HomeSeer Updater", "[ASK] not supported in install.txt file")
							End If

						' When the process pointer size matches the command (8 bytes for
						' [IS64BIT], less for [ISNOT64BIT]), the following instructions are
						' skipped up to the label ":" plus field 0. When it does not match, those
						' instructions run.
						Case "[IS64BIT]", "[ISNOT64BIT]"
							If arr_ln(2).Trim.Length = 0 Then
								WriteMon(ELogType.Error, "HomeSeer Updater", "Invalid 64BIT statement in install.txt.")
								AddStatusText("ERROR: Invalid 64BIT statement in install.txt.", "#FF0000")
							Else
								Dim go_64bit As Boolean = False
								Select Case app
									Case "[IS64BIT]"
										If IntPtr.Size = 8 Then go_64bit = True
									Case "[ISNOT64BIT]"
										If IntPtr.Size < 8 Then go_64bit = True
								End Select
								If go_64bit = True Then
									'following files need to be install in 64bit, continue until next ":command"
									block_dir = arr_ln(0).Trim
									If String.IsNullOrEmpty(block_dir) = False Then
										iBlock = True
									Else
										WriteMon(ELogType.Error, "HomeSeer Updater", "64BIT statement in install.txt is missing a destination parameter.")
										AddStatusText("ERROR: 64BIT statement in install.txt is missing a destination parameter.", "#FF0000")
									End If
								End If
							End If

						' These commands are accepted and do nothing; [MSGBOX] only logs a
						' warning.
						Case "[INF]"
						Case "[MSGBOX]"
							WriteMon(ELogType.Warning, "Warning", "[MSGBOX] not supported in install.txt file")

						Case "[ISINSTALLER]"
						Case "[INSTALLER]"
						Case "[INSTALLER_NOWAIT]"
						' Field 0 is the section, field 3 the key, field 4 the value with %2C
						' standing for a comma, and optional field 5 the settings file. The value
						' is appended with no separator unless already contained, so existing
						' "a,b" plus "c" gives "a,bc".
						Case "[INIADD]"
							seckey = arr_ln(0)
							secval = arr_ln(3)
							stmp = Replace(arr_ln(4), "%2C", ",")
							If UBound(arr_ln) >= 5 Then
								inidir = arr_ln(5).Trim()
							Else
								inidir = ""
							End If
							sArg = SyvoNia.Global_Utils.GetSettingWithFile("", seckey, secval, "", inidir)
							If InStr(1, sArg, stmp) = 0 Then SyvoNia.Global_Utils.SaveSettingWithFile("", seckey, secval, sArg & stmp, inidir)

						' Like [INIADD] but with a comma separator: "a,b" plus "c" gives "a,b,c",
						' and an empty setting just gets "c". The containment test is on text, so
						' "b" is not added to "abc".
						Case "[INIADDPARM]"
							seckey = arr_ln(0)
							secval = arr_ln(3)
							stmp = Replace(arr_ln(4), "%2C", ",")
							If UBound(arr_ln) >= 5 Then
								inidir = arr_ln(5).Trim()
							Else
								inidir = ""
							End If
							sArg = SyvoNia.Global_Utils.GetSettingWithFile("", seckey, secval, "", inidir)
							If InStr(1, sArg, stmp) = 0 Then
								If sArg.Trim.Length = 0 Then
									SyvoNia.Global_Utils.SaveSettingWithFile("", seckey, secval, stmp, inidir)
								Else
									SyvoNia.Global_Utils.SaveSettingWithFile("", seckey, secval, sArg & "," & stmp, inidir)
								End If
							End If

						' Overwrites the setting with the decoded value.
						Case "[INI]"
							seckey = arr_ln(0)
							secval = arr_ln(3)
							stmp = Replace(arr_ln(4), "%2C", ",")
							If UBound(arr_ln) >= 5 Then
								SyvoNia.Global_Utils.SaveSettingWithFile("", seckey, secval, stmp, arr_ln(5).Trim())
							Else
								SyvoNia.Global_Utils.SaveSettingWithFile("", seckey, secval, stmp, "")
							End If

						' Deletes the files directly inside the target folder, not its subfolders.
						' The folder is field 2, or the subfolder after the command, placed under
						' gExePath unless it already contains that path. Each file is tried three
						' times with 5-second waits. Errors are printed to the console and do not
						' stop the install.
						Case "[DELFILES]"
							Try
								If dest_dir = "" Then
									dest_dir = arr_ln(2)
									If Right(dest_dir, 1) <> "\" Then dest_dir = dest_dir & "\"
								Else
									dest_dir = gExePath & "\" & dest_dir
								End If
								If InStr(LCase(dest_dir), LCase(gExePath)) = 0 Then dest_dir = gExePath & "\" & dest_dir 'take the directory out of the string
								dest_dir = FixPath(dest_dir)
								If Directory.Exists(FixPath(dest_dir)) Then
									For Each s As String In My.Computer.FileSystem.GetFiles(FixPath(dest_dir), Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.*")
										For retry As Integer = 0 To 2
											Try
												File.Delete(FixPath(s))
												Exit For
											Catch ex As Exception
												WriteMon(ELogType.Warning, "HomeSeer Updater", "Unable to delete the destination file: " & s & ", waiting then will retry")
												Thread.Sleep(5000)
											End Try
										Next retry
									Next
								End If
							Catch ex As Exception
								Console.WriteLine("Error, processing DELEFILES: " & ex.Message)
							End Try

						' Deletes the target folder itself and everything below it, resolved as
						' for [DELFILES]. An exception here ends the install through the outer
						' Catch.
						Case "[DELALL]"
							If dest_dir = "" Then
								dest_dir = arr_ln(2)
								If Right(dest_dir, 1) <> "\" Then dest_dir = dest_dir & "\"
							Else
								dest_dir = gExePath & "\" & dest_dir
							End If
							If InStr(LCase(dest_dir), LCase(gExePath)) = 0 Then dest_dir = gExePath & "\" & dest_dir 'take the directory out of the string
							If Directory.Exists(FixPath(dest_dir)) Then
								Dim di As DirectoryInfo
								di = New DirectoryInfo(FixPath(dest_dir))
								di.Delete(True)
							End If

						' Extracts a .zip from the package folder into a folder resolved as for
						' [DELFILES], with a leading ".\" removed. A failure to create that folder
						' is only logged.
						Case "[UNZIP]"
							If InStr(sfile.ToLower, ".zip") = 0 Then
								cfg_line = "Error unzipping file: " & sfile & ".  It does not appear to be a zip archive."
								WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
								AddStatusText(cfg_line, "#FF0000")
								Err.Clear()
								Return cfg_line
							End If
							dfile = FixPath(wdir & "\" & sfile)
							If dest_dir = "" Then
								dest_dir = arr_ln(2)
								If Not dest_dir.EndsWith("\") Then dest_dir = dest_dir & "\"
							Else
								dest_dir = gExePath & "\" & dest_dir
							End If
							If dest_dir.StartsWith(".\") Then dest_dir = dest_dir.Substring(2)
							If InStr(dest_dir.ToLower, gExePath.ToLower) = 0 Then dest_dir = gExePath & "\" & dest_dir 'take the directory out of the string
							If Directory.Exists(FixPath(dest_dir)) = False Then
								Try
									Directory.CreateDirectory(FixPath(dest_dir))
								Catch ex As Exception
									WriteMon(ELogType.Error, "HomeSeer Updater", "Installing package, problem creating directory: " & ex.Message)
								End Try
							End If
							WriteMon(ELogType.Info, "HomeSeer Updater", "Extracting files from zip file: " & FixPath(wdir & "\" & sfile) & " Destination: " & FixPath(dest_dir))
							AddStatusText("Extracting files from zip file: " & sfile, "#000080")
							'Unzip file to dir
							Zip.Updater_UnZipFile(FixPath(wdir & "\" & sfile), FixPath(dest_dir), False, False, "")
							WriteMon(ELogType.Info, "HomeSeer Updater", "Extraction Complete.")
							AddStatusText("Extraction Complete.", "#000080")

						' Same as [UNZIP], except that the fourth argument to
						' Zip.Updater_UnZipFile is True, and a folder MyMkDir cannot create stops
						' the install.
						Case "[UNZIPOVER]"
							'Unzip file to dir, overwriting if necessary
							If InStr(LCase(sfile), ".zip") = 0 Then
								cfg_line = "Error unzipping file: " & sfile & ".  It does not appear to be a zip archive."
								WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
								AddStatusText(cfg_line, "#FF0000")
								Return cfg_line
							End If
							dfile = FixPath(wdir & "\" & sfile)
							If dest_dir = "" Then
								dest_dir = arr_ln(2)
								If Right(dest_dir, 1) <> "\" Then dest_dir = dest_dir & "\"
							Else
								dest_dir = gExePath & "\" & dest_dir
							End If
							If InStr(dest_dir.ToLower, gExePath.ToLower) = 0 Then dest_dir = gExePath & "\" & dest_dir 'take the directory out of the string
							If Dir(FixPath(dest_dir), FileAttribute.Directory) = "" Then If MyMkDir(FixPath(dest_dir)) = False Then cfg_line = "Error creating directory " & FixPath(dest_dir) : WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line) : AddStatusText(cfg_line, "#FF0000") : Return cfg_line
							WriteMon(ELogType.Info, "HomeSeer Updater", "Extracting files from zip file: " & sfile)
							AddStatusText("Extracting files from zip file: " & sfile, "#000080")
							Zip.Updater_UnZipFile(FixPath(wdir & "\" & sfile), FixPath(dest_dir), False, True, "")
							WriteMon(ELogType.Info, "HomeSeer Updater", "Extraction Complete.")
							AddStatusText("Extraction Complete.", "#000080")

						' Copies the package file to gExePath\dest_dir\sfile. With flag 64, the
						' copy happens only when CompareFileVersion(source, destination) is
						' positive. After copying, PROD_HOMETROLLER passes the file to
						' hsiface.InstallScript.
						Case "."
							DestFileName = gExePath & "\" & dest_dir & sfile
							'only install when the package file is newer than the installed one
							If (sdir And 64) <> 0 Then
								Dim dest_info As FileVersionInfo = FileVersionInfo.GetVersionInfo(DestFileName)
								Dim src_info As FileVersionInfo = FileVersionInfo.GetVersionInfo(dfile)
								If dest_info IsNot Nothing And src_info IsNot Nothing Then
									If Not (CompareFileVersion(src_info.FileVersion, dest_info.FileVersion) > 0) Then Continue For
								End If
							End If
							fvalid = False
							If Dir(FixPath(DestFileName), FileAttribute.Normal) <> "" Then fvalid = True

							' PROD_LINUX deletes an existing destination and copies nothing. For
							' PROD_WINDOWS, CInt(True) is -1 with all bits set, so the test
							' reduces to sdir And 16 when the file exists and to 0 when it does
							' not. For example, sdir 16 with an existing file skips the copy.
							If (sdir And PROD_LINUX) <> 0 Then
								If fvalid = True Then
									WriteMon(ELogType.Info, "HomeSeer Updater", "Deleting file: " & DestFileName)
									AddStatusText("Deleting file: " & DestFileName, "#000080")
									Kill(FixPath(DestFileName))
								End If
							ElseIf (sdir And PROD_WINDOWS And CInt(fvalid)) <> 0 Then
								WriteMon(ELogType.Warning, "HomeSeer Updater", "File exists, not overwriting: " & DestFileName)
								AddStatusText("File exists, not overwriting: " & DestFileName, "#D58000")
							Else
								'File not destination dependent
								'Check directory is available
								If Dir(FixPath(gExePath & "\" & dest_dir), FileAttribute.Directory) = "" Then
									WriteMon(ELogType.Info, "HomeSeer Updater", "Making dir: " & FixPath(gExePath & "\" & dest_dir))
									AddStatusText("Making dir: " & FixPath(gExePath & "\" & dest_dir), "#000080")
									If MyMkDir(FixPath(dest_dir)) = False Then cfg_line = "Error creating directory " & FixPath(dest_dir) : Return cfg_line
								End If
								WriteMon(ELogType.Info, "HomeSeer Updater", "Copying file: " & FixPath(DestFileName))
								AddStatusText("Copying file: " & FixPath(DestFileName), "#000080")
								If Not File.Exists(dfile) Then
									cfg_line = "Package file not found: " & FixPath(dfile)
									WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
									AddStatusText(cfg_line, "#FF0000")
									Return cfg_line
								Else
									'First kill the target file if we are installing a new version of HS3
									'If we can't kill it, we will just overwrite.
									'A system restart is required to key all the files off the new version of HS3.

									Try
										' The old file is removed first; if that fails, the copy
										' below overwrites it.
										If File.Exists(FixPath(DestFileName)) Then
											Kill(FixPath(DestFileName))
										End If
									Catch ex As Exception
									End Try
									Try
										FileCopy(FixPath(dfile), FixPath(DestFileName))
									Catch ex8 As Exception
										' A failed copy is retried once after clearing the
										' destination's attributes. A second failure stops the
										' install, reporting the first error's message.
										Try
											File.SetAttributes(FixPath(DestFileName), FileAttributes.Normal)
											FileCopy(FixPath(dfile), FixPath(DestFileName))
										Catch exNew As Exception
											cfg_line = "Error while copying source to " & FixPath(DestFileName) & ", detailed error: " & ex8.Message
											WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
											AddStatusText(cfg_line, "#FF0000")
											Return cfg_line
										End Try
									End Try
								End If
								If sdir And PROD_HOMETROLLER Then
									WriteMon(ELogType.Info, "HomeSeer Updater", "Running script install, please wait...")
									AddStatusText("Running script install, please wait...", "#000080")
									' Post a task to complete the install
									hsiface.InstallScript(sfile, "")
								End If
							End If

						' Copies gExePath\field 0 to gExePath\field 2, with the flags in field 3.
						' The destination is split at its last slash into folder and file name,
						' and the folder is created when missing.
						Case "[LOCALCOPY]"
							dfile = FixPath(gExePath & "\" & arr_ln(0))
							DestFileName = FixPath(gExePath & "\" & arr_ln(2))
							sdir = Val(arr_ln(3).Trim)
							fvalid = My.Computer.FileSystem.FileExists(DestFileName)
							If (sdir And PROD_WINDOWS And CInt(fvalid)) <> 0 Then
								WriteMon(ELogType.Warning, "HomeSeer Updater", "File exists, not overwriting: " & DestFileName)
								AddStatusText("File exists, not overwriting: " & DestFileName, "#D58000")
							Else
								iEXE = False
								For itmp = DestFileName.Length To 1 Step -1
									If Mid(DestFileName, itmp, 1) = "\" Or Mid(DestFileName, itmp, 1) = "/" Then
										iEXE = True
										dest_dir = DestFileName.Substring(0, itmp - 1)
										sfile = Mid(DestFileName, itmp + 1)
										Exit For
									End If
								Next itmp
								If Not iEXE Then
									cfg_line = "Destination apparently did not include a filename."
									WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
									AddStatusText(cfg_line, "#FF0000")
									Return cfg_line
								End If
								If Dir(FixPath(dest_dir), FileAttribute.Directory) = "" Then
									WriteMon(ELogType.Info, "HomeSeer Updater", "Making dir: " & FixPath(dest_dir))
									AddStatusText("Making dir: " & FixPath(dest_dir), "#000080")
									If MyMkDir(FixPath(dest_dir)) = False Then
										cfg_line = "Error creating directory " & FixPath(dest_dir)
										Return cfg_line
									End If
								End If
								WriteMon(ELogType.Info, "HomeSeer Updater", "Copying file: " & dfile & " to " & DestFileName)
								AddStatusText("Copying file: " & dfile & " to " & DestFileName, "#000080")
								fattr = CShort(GetAttr(dfile))
								' With ignore_Destination_file_copy_errors set, a source whose
								' attributes hit the 222 mask stops the install; with it clear,
								' this check passes.
								If (fattr And 222) > 0 Then
									If ignore_Destination_file_copy_errors Then
										cfg_line = "File " & dfile & " is hidden, system, or a directory and cannot be copied."
										WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
										AddStatusText(cfg_line, "#FF0000")
										WriteMon(ELogType.Error, "HomeSeer Updater", "Package Installation aborted.")
										AddStatusText("Package Installation aborted.", "#FF0000")
										Return cfg_line
									End If
								End If
								If fvalid Then fattr = CShort(GetAttr(DestFileName)) Else fattr = 0
								If (fattr And 222) > 0 Then
									If ignore_Destination_file_copy_errors Then
										cfg_line = "File " & DestFileName & " is hidden, system, or a directory and cannot be over-written."
										WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
										AddStatusText(cfg_line, "#FF0000")
										WriteMon(ELogType.Error, "HomeSeer Updater", "Installation aborted.")
										AddStatusText("Installation aborted.", "#FF0000")
										Return cfg_line
									End If
								End If
								' A read-only destination is made normal so the copy can overwrite
								' it.
								If (fattr And 1) = 1 Then
									File.SetAttributes(DestFileName, FileAttributes.Normal)
								End If
								Try
									FileCopy(FixPath(dfile), FixPath(DestFileName))
								Catch ex1 As System.IO.FileNotFoundException
									' A missing source is logged, as a warning when
									' ignore_Destination_file_copy_errors is set, and the install
									' goes on either way.
									cfg_line = "File is missing: " & dfile
									If ignore_Destination_file_copy_errors Then
										WriteMon(ELogType.Warning, "HomeSeer Updater", cfg_line)
										AddStatusText(cfg_line, "#D58000")
									Else
										WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
										AddStatusText(cfg_line, "#FF0000")
									End If
								Catch ex7 As Exception
									' Any other error clears the destination's attributes and
									' retries once. If that also fails, the install continues when
									' ignore_Destination_file_copy_errors is set and stops
									' otherwise.
									File.SetAttributes(FixPath(DestFileName), FileAttributes.Normal)
									Err.Clear()
									Try
										FileCopy(FixPath(dfile), FixPath(DestFileName))
									Catch ex55 As Exception
										If ignore_Destination_file_copy_errors Then
											cfg_line = "Copying file to " & DestFileName & ", encountered error: " & Err.Description
											WriteMon(ELogType.Warning, "HomeSeer Updater", cfg_line)
											AddStatusText(cfg_line, "#D58000")
											WriteMon(ELogType.Warning, "HomeSeer Updater", "Localcopy non-fatal is set, installation will continue.")
											AddStatusText("Localcopy non-fatal is set, installation will continue.", "#D58000")
										Else
											cfg_line = "Copying file to " & DestFileName & ", Detailed error: " & Err.Description
											WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
											AddStatusText(cfg_line, "#FF0000")
											WriteMon(ELogType.Error, "HomeSeer Updater", "Installation aborted.")
											AddStatusText("Installation aborted.", "#FF0000")
											Err.Clear()
											Return cfg_line
										End If
									End Try
								End Try
							End If
							If sdir And PROD_HOMETROLLER Then
								WriteMon(ELogType.Info, "HomeSeer Updater", "Running script install, please wait...")
								AddStatusText("Running script install, please wait...", "#000080")
								' Post a task to complete the install
								hsiface.InstallScript(sfile, "")
							End If

						Case "[WINSYS]"
						Case "[FONT]"
						' An unknown command is logged and skipped; it does not fail the install.
						Case Else
							WriteMon(ELogType.Warning, "HomeSeer Updater", "Error, Unknown updater command: " & app)
					End Select
				End If
			Next
			Return ""

		Catch ex As Exception
			' Any exception ends the script and returns the instruction line being processed, with
			' the message and stack trace.
			cfg_line = "Error processing updater.txt on line: " & current_line & " Error: " & ex.Message & "->" & ex.StackTrace
			WriteMon(ELogType.Error, "HomeSeer Updater", cfg_line)
			Return cfg_line
		End Try

	End Function

	Public Function GetLastErrorStr(ByRef dwErrCode As Int32) As String

		On Error Resume Next

		Static lpMsgBuf As String = Space$(257)

		Static retVal As Int32

		If retVal <> 0 Then
			GetLastErrorStr = Left$(lpMsgBuf, retVal)
		Else
			GetLastErrorStr = "Unknown error."
		End If

	End Function

End Module
End Namespace
