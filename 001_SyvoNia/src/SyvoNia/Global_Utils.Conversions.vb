Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Web

Imports Scheduler
Imports Scheduler.clsDeviceEnumeration
Imports Scheduler.Classes.clsTrigger

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports Scriban

Imports HomeSeerAPI
Imports HomeSeer.PluginSdk


Namespace SyvoNia
Partial Module Global_Utils

#Region "String/Time Manipulation"

    Public Function SecondsToTimeString(ByVal secs As Integer) As String

        'takes an integer representing number of seconds, and returns
        'a timestring that can be displayed on the screen of the
        'form HH:MM:SS

        Dim result As String = ""

        ' Any value under 60, including every negative value, returns the plain absolute number.
        ' Larger values give H:MM:SS or M:SS, for example 3725 gives "1:02:05" and 75 gives
        ' "1:15".
        If secs < 60 Then
            Return Math.Abs(secs).ToString
        End If

        Dim span As New TimeSpan(0, 0, Math.Abs(secs))

        If span.TotalHours >= 1 Then
            result = Math.Floor(span.TotalHours).ToString & ":"

            result &= IIf(Len(span.Minutes.ToString) = 1, "0" & span.Minutes.ToString, span.Minutes.ToString) & ":"

            result &= IIf(Len(span.Seconds.ToString) = 1, "0" & span.Seconds.ToString, span.Seconds.ToString)

        ElseIf span.Minutes > 0 Then

            result = span.Minutes.ToString & ":"

            result &= IIf(Len(span.Seconds.ToString) = 1, "0" & span.Seconds.ToString, span.Seconds.ToString)

        Else
            result = span.Seconds.ToString

        End If

        Return result

    End Function

    Public Function TimeStringToSeconds(ByVal TString As String) As Integer

        'takes a timestring in format HH:MM:SS and returns the integer
        'value that represents number of seconds this string contains
        If TString Is Nothing Then Return 0

        If TString.Trim = "" Then Return 0 'empty string was passed

        ' Without a colon, the whole string is taken as seconds, for example "90" gives 90.
        If Not TString.Contains(":") Then Return Val(TString.Trim)

        Dim parts() As String = Split(TString.Trim, ":")
        Dim h As Integer = 0, m As Integer = 0, s As Integer = 0

        ' Empty parts count as zero, so "1::5" gives 1 h 0 m 5 s.
        For i As Integer = 0 To UBound(parts)
            If parts(i) Is Nothing Then parts(i) = "0"
            If parts(i).Trim = "" Then parts(i) = "0"
        Next

        ' One part is seconds, two parts are M:SS, and three parts are H:MM:SS. With more than
        ' three parts only the last three count, so "1:2:3:4" gives 2 h 3 m 4 s. Val reads a
        ' non-numeric part as 0.
        Select Case UBound(parts)
            Case 2
                h = Val(parts(0).Trim)
                m = Val(parts(1).Trim)
                s = Val(parts(2).Trim)
            Case 1
                m = Val(parts(0).Trim)
                s = Val(parts(1).Trim)
            Case 0
                s = Val(parts(0).Trim)
            Case Else
                h = Val(parts(UBound(parts) - 2).Trim)
                m = Val(parts(UBound(parts) - 1).Trim)
                s = Val(parts(UBound(parts)).Trim)
        End Select

        Dim span As New TimeSpan(h, m, s)
        Return span.TotalSeconds

    End Function

    Public Function NumChars(ByRef st As String, ByRef ch As String)

        'returns the number of times character ch is in string st
        ' uses the fast built in function Instr()

        Dim Count As Integer = 0
        Dim x As Integer = 1

        Do While x <> 0

            ' The search restarts one character after the previous match, so a multi-character ch
            ' is counted with overlaps. For example, "aa" in "aaa" gives 2.
            x = InStr(x, st, ch)

            If x <> 0 Then

                x += 1
                Count += 1

            End If

        Loop

        Return Count

    End Function


    Public Function IsAlpha(ByRef ch As String) As Boolean

        'returns true if ch is an alphanumeric character or space
        On Error Resume Next
        ' Only the first character is tested. An empty ch raises an error that Resume Next skips,
        ' which leaves code 0 and returns False.
        Dim code As Integer = Asc(ch)

        If code >= 48 And code <= 57 Then  'numeric 0..9
            Return True
        End If

        If code >= 97 And code <= 122 Then  'lower case a..z
            Return True
        End If

        If code >= 65 And code <= 90 Then   'upper case A..Z
            Return True
        End If

        If code = 32 Or code = 45 Then   'spaces and dashes
            Return True
        End If

        Return False
    End Function

    Public Function GetVersionInfo(ByVal sFile As String) As String

        Dim ver As String
        Dim theVersion As String = ""

        Try

            Dim file As FileVersionInfo = FileVersionInfo.GetVersionInfo(sFile)

            theVersion = file.FileMajorPart.ToString + "."
            theVersion += file.FileMinorPart.ToString + "."
            theVersion += file.FileBuildPart.ToString + "."
            theVersion += file.FilePrivatePart.ToString

        Catch ex As Exception
            Return "N/A"
        End Try

        ver = theVersion

        Return ver
    End Function


    Public Function EncodeHex(ByRef txt As String, Optional ByVal culture As CultureInfo = Nothing) As String
        Dim i As Integer
        Dim tStr As New Classes.clsString
        Dim h As Integer, c As String
        Dim saveCulture As CultureInfo

        '------- for speed purposes, each character is replaced by a two-digit 
        '        hexadecimal code from 00 to FF.  If any string containing characters with ASCII
        '        codes of 255 or higher is encoded, it is replaced with FF.

        saveCulture = Thread.CurrentThread.CurrentCulture       ' save current thread culture
        If Not IsNothing(culture) Then Thread.CurrentThread.CurrentCulture = culture

        ' Convert a String into its Hexadecimal equivalent
        ' This is a byte array to ASCII conversion where 2 digit hex codes represent each ASCII char
        ' Codes above 255 are represented by 2 F's (reserved code)

        Dim chars() As Char = txt.ToCharArray()
        For Each ch As Char In chars
            c = ch
            h = Microsoft.VisualBasic.AscW(c)
            ' Code points above 255 are all written as FF, so this encoding cannot be reversed for
            ' such characters. For example, "AB" gives "4142".
            If h > 255 Then h = 255
            tStr.Add(Hex(h).PadLeft(2, "0"))
        Next

        Thread.CurrentThread.CurrentCulture = saveCulture       'restore culture on the thread

        Return tStr.value

    End Function

    Public Function EncodeHexUTF8(ByRef txt As String, Optional ByVal culture As CultureInfo = Nothing) As String
        Dim saveCulture As CultureInfo

        saveCulture = Thread.CurrentThread.CurrentCulture       ' save current thread culture

        ' An empty or Nothing input returns "" before the thread culture is touched.
        If String.IsNullOrEmpty(txt) Then Return ""

        If Not IsNothing(culture) Then Thread.CurrentThread.CurrentCulture = culture

        ' Convert a String into its Hexadecimal UTF8 equivalent

        Dim sb As New System.Text.StringBuilder()
        ' The output always starts with the UTF-8 preamble bytes. DecodeHex uses them to choose
        ' UTF-8 decoding.
        For Each b As Byte In System.Text.Encoding.UTF8.GetPreamble
            sb.Append(Hex(b).PadLeft(2, "0"))
        Next
        Dim txtBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(txt)
        For Each b As Byte In txtBytes
            sb.Append(Hex(b).PadLeft(2, "0"))
        Next

        Thread.CurrentThread.CurrentCulture = saveCulture       'restore culture on the thread

        Return sb.ToString

    End Function

    Public Function DecodeHex(ByRef txt As String, Optional ByVal culture As CultureInfo = Nothing) As String

        Dim b2() As Byte
        Dim rStr As String = ""
        Dim h As String
        Dim saveCulture As CultureInfo

        Try
            If String.IsNullOrEmpty(txt) Then Return ""

            ' check for UTF16 by looking for the UTF16 embed
            If Len(txt) > 15 Then
                ' This 16-character header marks the four-digits-per-character form produced for
                ' UTF-16 text. Such strings go to DecodeHexW.
                If Left(txt, 16) = "FF00FF11FF22FFAA" Then Return DecodeHexW(txt, culture)
            End If

            ' Convert a Hexadecimal String into its ASCII equivalent
            ' String must be byte encoded as 2 digit hex code without spaces or tags
            ReDim b2(CInt(((Len(txt) - 2) / 2)))

            saveCulture = Thread.CurrentThread.CurrentCulture       ' save current thread culture
            If Not IsNothing(culture) Then Thread.CurrentThread.CurrentCulture = culture

            For k As Integer = 1 To Len(txt) - 1 Step 2
                h = Mid(txt, k, 2)
                b2(CInt((k - 1) / 2)) = Convert.ToByte(h, 16)
            Next

            ' support for utf-8 characters
            If b2.Length > 2 AndAlso
               b2(0) = System.Text.Encoding.UTF8.GetPreamble()(0) AndAlso
               b2(1) = System.Text.Encoding.UTF8.GetPreamble()(1) AndAlso
               b2(2) = System.Text.Encoding.UTF8.GetPreamble()(2) Then
                rStr = System.Text.Encoding.UTF8.GetString(b2, 3, b2.Length - 3)
            Else
                rStr = System.Text.Encoding.Default.GetString(b2, 0, b2.Length)
            End If

            Thread.CurrentThread.CurrentCulture = saveCulture       'restore culture on the thread

        Catch ex As Exception
            ' Any failure, such as non-hex characters, returns the input unchanged. This includes
            ' exceptions thrown by DecodeHexW.
            Return txt
        End Try

        Return rStr

    End Function

    Private Function DecodeHexW(ByRef txt As String, Optional ByVal culture As CultureInfo = Nothing) As String
        Dim h As Integer, i As Integer
        Dim tStr As New Classes.clsString
        Dim saveCulture As CultureInfo

        saveCulture = Thread.CurrentThread.CurrentCulture       ' save current thread culture
        If Not IsNothing(culture) Then Thread.CurrentThread.CurrentCulture = culture

        If txt Is Nothing Then Throw New ArgumentException("Invalid (null) value passed", "txt")
        If Left(txt, 16) <> "FF00FF11FF22FFAA" Then Throw New ArgumentException("Invalid Encoding", "txt")
        If Len(txt) Mod 4 <> 0 Then Throw New ArgumentException("Invalid encoded string length", "txt")

        ' Convert a Hexadecimal String into its clsString equivalent
        ' String must be Word encoded as 4 digit hex code without spaces or tags, prefixed with header
        For i = 17 To Len(txt) - 1 Step 4
            h = Convert.ToInt32(Mid(txt, i, 4), 16)
            tStr.Add(ChrW(h).ToString)
        Next

        Thread.CurrentThread.CurrentCulture = saveCulture       'restore culture on the thread

        Return tStr.value

    End Function
#End Region


    Public Function TimePart(ByRef dtInput As Object) As String
        'returns the time portion of a date time variable
        Dim hr As Integer, mn As Integer
        Dim mn_s As String = ""

        On Error Resume Next

        ' Non-date input returns midnight in the same 12-hour format. For example, 13:05 gives
        ' "1:05 PM".
        If Not IsDate(dtInput) Then Return "12:00 AM"

        Dim dt As DateTime = CDate(dtInput)
        hr = Hour(dt)
        mn = Minute(dt)

        If mn < 10 Then
            mn_s = "0" & Convert.ToString(mn)
        Else
            mn_s = Convert.ToString(mn)
        End If

        If hr < 12 Then
            ' Hour 0 is shown as 12 AM.
            If hr = 0 Then hr = 12
            TimePart = Convert.ToString(hr) & ":" & mn_s & " AM"
        Else
            If hr > 12 Then hr = hr - 12
            TimePart = Convert.ToString(hr) & ":" & mn_s & " PM"
        End If

    End Function

    Public Sub WriteMon(ByVal mType As Logging.ELogType, ByVal source As String, ByVal msg As String)
        ' The enum name becomes the type column and source becomes sFrom. Priority and error code
        ' are 0.
        WriteMon(System.Enum.GetName(GetType(Logging.ELogType), mType), msg, , 0, source)
    End Sub

    Public Sub WriteMon(ByVal mType As Logging.ELogType, ByVal source As String, ByVal msg As String, ByVal DeviceID As Integer, Optional ByVal EventID As Integer = 0)
        WriteMon(System.Enum.GetName(GetType(Logging.ELogType), mType), msg, , 0, source, , True, DeviceID, EventID)
    End Sub

    Public Sub WriteMon(ByVal mtype As String, ByVal msg As String, Optional ByVal color As String = "", Optional ByVal Pri As Integer = 0, Optional ByVal sFrom As String = "HomeSeer", Optional ByVal ErrorCode As Integer = 0, Optional ByVal DoSetEvent As Boolean = True, Optional ByVal DeviceID As Integer = 0, Optional ByVal EventID As Integer = 0)
        'mType is "message" or "error", determining what appears in the "Type" column
        'after the date and time.
        'msg is what gets displayed for that event
        'color will normally be black, but for errors is probably red
        Dim tStr As String = ""
        Dim eventDetailsStripped As String = ""

        ' The console line and the debug log are written before the gLogEnabled and shutdown
        ' checks, so they still appear when logging is off.
        If LogToConsole Then Console.WriteLine(Format(Now, "HH:mm:ss:ffff") & ":[" & mtype & "]->" & msg)

        Try

            If gDebug > 0 Then WriteDebugLog($"{DateTime.Now.ToString}~{sFrom}~{mtype}~{msg}", 1073741824, False, False, False, False, False)

            If Not gLogEnabled Then Exit Sub

            If (Not gLogSystem Is Nothing) AndAlso gLogSystem.ShuttingDown Then
                Exit Sub
            End If

            If StringIsNullOrEmpty(color) Then color = ""
            If StringIsNullOrEmpty(msg) Then msg = ""
            If StringIsNullOrEmpty(mtype) Then mtype = ""
            If StringIsNullOrEmpty(sFrom) Then sFrom = ""

            Dim msgBuf = msg
            If msgBuf Is Nothing Then msgBuf = ""

            If (Not StringIsNullOrEmpty(msg)) Then
                msg = System.Web.HttpUtility.HtmlDecode(msg)
            End If

            Dim mTypeBuf = mtype
            If (mTypeBuf Is Nothing) Then mTypeBuf = ""

            If (Not StringIsNullOrEmpty(mtype)) Then
                mtype = System.Web.HttpUtility.HtmlDecode(mtype)
            End If

            ' An empty source was turned into "" above, so it is replaced by the current thread's
            ' name here.
            If StringIsNullOrEmpty(sFrom) Then
                sFrom = Thread.CurrentThread.Name
            End If

            'Strip CrLf newlines from event details

            eventDetailsStripped = msg
            eventDetailsStripped = Replace(eventDetailsStripped, vbCrLf, "", 1)


            ' Entry layout is "date source~!~type~!~details" plus CrLf. Only CrLf pairs are
            ' stripped, so a lone LF stays inside the details.
            tStr = String.Format("{0} {1}~!~{2}~!~{3}{4}", DateTime.Now.ToString, sFrom, mtype, eventDetailsStripped, vbCrLf)

            If (gStartingUp) Then
                Try
                    WriteStartupLog(tStr)
                Catch ex As Exception
                    ' Don't do anything
                End Try

            End If

            ' During startup, entries go only to the startup log and not to SetLogEvent.
            ' gLogSystem receives them in both cases.
            If Not gStartingUp And DoSetEvent Then
                SetLogEvent(Now(), mtype, eventDetailsStripped, color, Pri, sFrom, ErrorCode)
            End If

            ' gLogSystem receives msgBuf and mTypeBuf, which hold the text before HtmlDecode. The
            ' startup log and SetLogEvent receive the decoded text.
            If gLogSystem IsNot Nothing Then _
                        gLogSystem.Add(Now(), mTypeBuf, msgBuf, color, Pri, sFrom, ErrorCode, DeviceID, EventID)

        Catch ex As Exception

        End Try

    End Sub

    Public Function ValidateScriptLicenseReal(ByRef LicenseID As String, ByRef ProductID As String, Optional ByRef bDisplay As Boolean = True) As Integer
        Dim DaysLeft As Integer = -1
        Dim bSuccessful As Boolean = False
        Dim sLogString As String = ""
        On Error Resume Next

        ' Return values: -1 means no licence or an ended trial, 999 means commercial, and
        ' otherwise the trial days left, capped at 100.
        If Len(LicenseID) = 0 Then
            ' If no license ID is present then do not run script
            Return -1
        End If

        DaysLeft = -1
        bSuccessful = False

        If clsRegister.GetRegistrationStatus(LicenseID, False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.RMM_Commercial Then
            bSuccessful = True
            Return 999
        ElseIf clsRegister.GetRegistrationStatus(LicenseID, False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.RMM_Trial Then
            bSuccessful = True
            DaysLeft = clsRegister.DaysLeftOnTrial(LicenseID)
            If bDisplay Then
                ' This call uses the string overload, so the licence ID appears as the entry type.
                WriteMon(LicenseID, "You have " & Convert.ToString(DaysLeft) & " days remaining to evaluate " & ProductID & " (" & LicenseID & ").")
            End If
            If DaysLeft > 99 Then Return 100
            Return DaysLeft
        End If

        If bDisplay Then
            WriteMon(LicenseID, "The trial period for " & ProductID & " (" & LicenseID & ") is over.  Please register it to continue using it. (1)")
        End If
        bSuccessful = False
        Return -1

    End Function

    Public Sub ShowHelpTopic(ByRef id As Integer)

    End Sub

    Public Function ParseAttributes(ByRef attr As String) As Classes.CONTROL_PARMS
        ' attr can contain multiple options, delimited by \
        ' and include the following attributes:
        '
        ' E:number of columns in multi-column combobox
        ' C:caption
        ' L:listIndex
        ' M:number of lines in a multi-line text box
        ' N:if T, no newline
        ' O:if T, any keys entered will trigger a changed event
        ' P:if T, field is a password
        ' S:if T, field is a sorted combo box
        ' V:if T, control is visible
        ' W:width of control in pixels
        Dim i As Integer, o As String, j As Integer, k As Integer, x As String, l As Integer
        Dim allDigits As Boolean, newParms As Classes.CONTROL_PARMS
        Dim m As Integer

        On Error Resume Next

        ' These defaults are what the function returns when attr is shorter than 2 characters or
        ' contains no recognised option.
        newParms.caption = ""
        newParms.ListIndex = -1
        newParms.Multiline = 1
        newParms.NoNewLine = False
        newParms.OnChange = False
        newParms.password = False
        newParms.Sorted = True
        newParms.Visible = True
        newParms.width = -1
        newParms.ExpandColumns = 0
        ParseAttributes = newParms

        If Len(attr) < 2 Then Exit Function

        i = 1

        ' Options follow backslashes, and text before the first backslash is ignored. For example,
        ' "\W=200\P=T" gives width 200 and password True.
        Do While InStr(i, attr, "\", CompareMethod.Binary) > 0 And i < Len(attr)

            j = InStr(i, attr, "\", CompareMethod.Binary)
            k = InStr(j + 1, attr, "\", CompareMethod.Binary)

            If k = 0 Then
                o = Mid(attr, j + 1).Trim
                i = Len(attr)
            Else
                o = Mid(attr, j + 1, k - j - 1).Trim
                ' Starting the next search at backslash k makes it the start of the following
                ' option.
                i = k
            End If

            ' An option needs a key letter followed by "=". The key is matched case-insensitively.
            If Mid(o, 2, 1) = "=" Then

                x = UCase(Left(o, 1))

                Select Case x
                    Case "C"
                        If Len(o) > 2 Then newParms.caption = Mid(o, 3)
                    Case "E"
                        allDigits = True

                        ' Numeric options are applied only when every character after "=" is a
                        ' digit, so "W=-5" is ignored. An empty value gives Val("") = 0.
                        For l = 3 To Len(o)
                            If InStr("0123456789", Mid(o, l, 1)) = 0 Then
                                allDigits = False
                                Exit For
                            End If
                        Next l

                        If allDigits Then newParms.ExpandColumns = Val(Mid(o, 3))
                    Case "L"
                        allDigits = True

                        For l = 3 To Len(o)
                            If InStr("0123456789", Mid(o, l, 1)) = 0 Then
                                allDigits = False
                                Exit For
                            End If
                        Next l

                        If allDigits Then newParms.ListIndex = Val(Mid(o, 3))
                    Case "M"
                        allDigits = True

                        For l = 3 To Len(o)
                            If InStr("0123456789", Mid(o, l, 1)) = 0 Then
                                allDigits = False
                                Exit For
                            End If
                        Next l

                        If allDigits Then newParms.Multiline = Val(Mid(o, 3))
                    Case "N"
                        ' Any value other than T or t sets the flag to False.
                        newParms.NoNewLine = IIf(UCase(Mid(o, 3, 1)) = "T", True, False)
                    Case "O"
                        newParms.OnChange = IIf(UCase(Mid(o, 3, 1)) = "T", True, False)
                    Case "P"
                        newParms.password = IIf(UCase(Mid(o, 3, 1)) = "T", True, False)
                    Case "S"
                        newParms.Sorted = IIf(UCase(Mid(o, 3, 1)) = "T", True, False)
                    Case "V"
                        newParms.Visible = IIf(UCase(Mid(o, 3, 1)) = "T", True, False)
                    Case "W"
                        allDigits = True

                        For l = 3 To Len(o)
                            If InStr("0123456789", Mid(o, l, 1)) = 0 Then
                                allDigits = False
                                Exit For
                            End If
                        Next l

                        If allDigits Then newParms.width = Val(Mid(o, 3))
                End Select
            End If
        Loop

        ParseAttributes = newParms

    End Function

    Public Sub SaveUsers()

        Dim Users As Users
        Dim outStr As String = ""
        Dim i As Short = 0
        Dim ue As DictionaryEntry
        Dim sW As StreamWriter = Nothing

        ' Only allow 1 thread to save the users to file at a time to avoid the following exception:
        '  System.IO.IOException: The process cannot access the file 'C:\HSTouch\Config\users.cfg.temp' 
        '     because it is being used by another process. at System.IO.FileStream.Init(String path, FileMode mode, 
        '     FileAccess access, Int32 rights, Boolean useRights, FileShare share, Int32 bufferSize, FileOptions 
        '     options, SECURITY_ATTRIBUTES secAttrs, String msgPath, Boolean bFromProxy) at System.IO.FileStream..ctor(
        '     String path, FileMode mode, FileAccess access, FileShare share, Int32 bufferSize, FileOptions options) at 
        '     System.IO.StreamWriter..ctor(String path, Boolean append, Encoding encoding, Int32 bufferSize) at 
        '     System.IO.StreamWriter..ctor(String path) at SyvoNia.Global_Utils.SaveUsers() at 
        '     Scheduler.clsData.addUser(String user, String pass, UserRights rights) at Scheduler.clsData.addUser(String 
        '     user, String pass, UserRights rights) at Scheduler.clsData.sUnlearnIndigo_Callback(Int32 jpwid, Int32 
        '     armed_state) at Scheduler.Plugins.WriteMessage(Int32 ID, Byte[] buf, Int32 nBytes, CONNECTION type) in 
        '     Plugins.vb:line 1837
        SyncLock SaveUsersLock
            Try
                ' A leftover temp file is removed first. If it cannot be deleted, nothing is
                ' saved.
                If IO.File.Exists(FixPath(gExePath & "\Config\users.cfg.temp")) Then IO.File.Delete(FixPath(gExePath & "\Config\users.cfg.temp"))
            Catch ex As Exception
                WriteMon("Error", "Unable to delete users.cfg temp file, cannot save users: " & ex.Message)
                Exit Sub
            End Try


            Try
                sW = New StreamWriter(FixPath(gExePath & "\Config\users.cfg.temp"))
            Catch ex As Exception
                WriteMon("Error", "Could not open user configuration file, user file was NOT saved: " & ex.Message)
                Exit Sub
            End Try

            Try

                ' File layout: the first line is the user count, then one line per user: hex
                ' username (UTF-8, after the preamble bytes that DecodeHex looks for), hex encrypted
                ' password, hex rights, hex page access, and the plain id.
                sW.WriteLine(UserList.Count.ToString)

                For Each ue In UserList
                    Users = CType(ue.Value, Users)
                    outStr = EncodeHexUTF8(Users.username) & "," & _
                             EncodeHex(CryptoAPI.EncryptData(Users.password, "", "", "")) & "," & _
                             EncodeHex(Users.Rights.ToString) & "," & _
                             EncodeHex(Users.page_access.ToString) & "," & _
                             Users.id.ToString

                    sW.WriteLine(outStr)
                Next

                Try
                    ' The writer must be closed before the copy, so the buffered lines reach the
                    ' temp file.
                    sW.Close()
                Catch ex As Exception
                    Throw
                End Try

                ' The file is written to the temp file first and then copied over users.cfg. A
                ' failure while writing therefore leaves the previous users.cfg in place.
                IO.File.Copy(FixPath(gExePath & "\Config\users.cfg.temp"), FixPath(gExePath & "\Config\users.cfg"), True)

            Catch ex As Exception
                WriteMon("Error", "Error saving user configuration file, user file was NOT saved properly: " & ex.Message)
                Try
                    sW.Close()
                Catch ex2 As Exception
                    'Continue
                End Try
                Exit Sub
            End Try

        End SyncLock
    End Sub

End Module
End Namespace
