' Turns a spoken reminder command into a scheduled reminder. VoiceCommandReminder first pulls out
' the reminder text and the optional target person. It then rewrites the command's words into
' tagged tokens for hour, minute, month and day, and reads the date and time back out of those
' tokens. Relative phrases such as "in 10 minutes" and day words such as "tomorrow" or a weekday
' also adjust the time. The result goes to CreateDelayedVoiceRemindAction.
' VoiceCommandGetReminderText repeats only the text-extraction step and returns the text instead
' of scheduling anything.
Imports HomeSeerAPI

Namespace SyvoNia
Partial Module VR_Utilities

#Region "Voice Command Reminders"

#Region "Set Voice Command Reminder"
    ''' <summary>
    ''' Works in fixed stages that share local state: reminder text and person, word normalisation
    ''' into tagged tokens, calendar date, clock time, relative offsets and day words, then final
    ''' assembly. Most stages catch and log their own errors, so a failed stage leaves its values at
    ''' their defaults and later stages carry on.
    ''' </summary>
    Public Sub VoiceCommandReminder(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String, Optional ByVal host As String = "")

        Dim vcParts() As String
        Dim i As Integer
        ' Nothing here is Date.MinValue, which marks "not set" for the time and date checks near
        ' the end.
        Dim holdtime As Date = Nothing
        Dim holddate As Date = Nothing
        Dim amount As Integer
        Dim spCustomTimer As New TimeSpan(0, 0, 0)
        Dim spDelay As New TimeSpan(0, 0, 0)
        Dim DayNames() As String = GetDayNameArray(True, False)
        Dim longSpecfic As String = ""
        Dim hourint As Integer
        Dim minutesint As Integer = 0
        Dim myStatus As String = ""
        Dim sx As String = ""
        Dim vcl As String = VCommand.ToLower
        Dim v As Integer
        Dim reminderstring As String = ""
        ' Stays Nothing unless an "IND:" token names a person, so a plain "remind me" command
        ' passes Nothing to CreateDelayedVoiceRemindAction.
        Dim rp As Global_Vars2.Reminder_People = Nothing
        Dim specificIndex As Boolean = False
        Dim ind As Integer
        Dim tomorrow As Boolean = False

        vcParts = Split(VCommand, " ")

        Try

            ' find if there is an "IND:" section at the start of the text
            ' if there is then skip it and process the rest of the text
            For i = 0 To UBound(vcParts)

                If vcParts(i) Is Nothing Then vcParts(i) = ""

                If vcParts(i).Trim.ToUpper.StartsWith("IND:") Then
                    specificIndex = True
                    ' The digits after "IND:" select the person, and the reminder text is
                    ' everything in the command after that token. The loop does not stop at a
                    ' match, so if several tokens start with "IND:" the last one decides.
                    sx = Mid(vcParts(i).Trim, 5)
                    v = InStr(VCommand, vcParts(i).Trim)
                    reminderstring = Mid(VCommand, v + Len(vcParts(i).Trim)).Trim
                    ind = CInt(Val(sx.Trim))
                    Try
                        ' An index that GetByIndex rejects leaves rp as Nothing, and the check
                        ' below then logs a warning and abandons the command.
                        rp = CType(gReminders.GetByIndex(ind), Global_Vars2.Reminder_People)
                    Catch ex As Exception
                        rp = Nothing
                    End Try
                End If
            Next

            If specificIndex = False Then
                v = InStr(vcl, "reminder")
                If v <> 0 Then
                    ' The offset skips "reminder" plus the following space. For example, "set a
                    ' reminder to feed the cat" yields "to feed the cat", which becomes "feed the
                    ' cat" once the leading "to " is removed below.
                    reminderstring = Mid(VCommand, v + 9)
                Else
                    v = InStr(vcl, "remind me")
                    If v <> 0 Then
                        reminderstring = Mid(VCommand, v + 10)
                    End If
                End If
            End If

            ' Without any reminder text there is nothing to announce, so the command is dropped
            ' before any date parsing.
            If reminderstring.Trim = "" Then
                WriteMon("Warning", "Could not get reminder from """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
                Exit Sub
            End If

            If specificIndex And rp Is Nothing Then
                WriteMon("Warning", "Could not get reminder person label from """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
                Exit Sub
            End If

            reminderstring = reminderstring.Trim

            ' "to " is checked before "that ", so "to that x" loses only "to ".
            If reminderstring.ToLower.StartsWith("to ") Then reminderstring = Mid(reminderstring, 4)
            If reminderstring.ToLower.StartsWith("that ") Then reminderstring = Mid(reminderstring, 6)

        Catch ex As Exception
            WriteMon("Error", "Processing reminder voice command reminder text: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        Dim s As String()

        ' The whole original command is split again, not just the reminder text, so number and
        ' time words inside the reminder text are also rewritten by the loop below.
        s = VCommand.Split(New Char() {" "c})

        '
        ' first loop through to change any number words into numbers
        '
        For i = 0 To s.Count - 1

            Dim num_str As String = s(i).ToLower

            Select Case num_str
                Case "one"
                    s(i) = "1"
                ' A number before "am" becomes an "HR::" hour tag, for example "seven am" becomes
                ' "HR::7 AM". Values already written with a colon are skipped because the Case
                ' Else branch tags those.
                Case "am", "a.m."
                    If Not s(i - 1).Contains(":") AndAlso IsANumber(s(i - 1), False) Then
                        s(i - 1) = "HR::" & WordToNumber(s(i - 1), False)
                    End If
                    s(i) = "AM"
                Case "pm", "p.m."
                    ' Unlike the "am" case, this does not check that the previous word is a number
                    ' before tagging it as the hour.
                    If Not s(i - 1).Contains(":") Then
                        s(i - 1) = "HR::" & WordToNumber(s(i - 1), False)
                    End If
                    s(i) = "PM"
                Case "o'clock"
                    Try
                        ' Here the word before "o'clock" becomes the hour tag, and "o'clock"
                        ' itself is blanked. Any failure leaves both tokens unchanged.
                        s(i - 1) = "HR::" & WordToNumber(s(i - 1), False)
                        s(i) = ""
                    Catch ex As Exception

                    End Try
                Case "january", "february", "march", "april", "may", "june", "july", "august", "september", "october", "november", "december"
                    ' A month word needs a day number after it, directly or after "the".
                    If i + 1 <= UBound(s) AndAlso Not (WordToNumber(s(i + 1), True) > 0 OrElse (s(i + 1) = "the" AndAlso i + 2 <= UBound(s) AndAlso WordToNumber(s(i + 2), True) > 0)) Then Continue For
                    ' The month becomes "mnth:" followed by the eMonth value. Only the two
                    ' characters after the tag are read back later.
                    s(i) = "mnth:" & CType(System.Enum.Parse(GetType(eMonth), s(i), True), eMonth)
                    If i + 1 > UBound(s) Then Continue For
                    ' After "the", two numbers are written as one pair, as in "the twenty first".
                    ' A single number after "the" becomes the day by itself.
                    If s(i + 1) = "the" Then
                        If i + 3 <= UBound(s) AndAlso IsANumber(s(i + 3), True) Then
                            s(i + 1) = "day:" & WordToNumber(s(i + 2), True) & " " & WordToNumber(s(i + 3), True)
                            s(i + 2) = ""
                            s(i + 3) = ""
                        Else
                            s(i + 1) = "day:" & WordToNumber(s(i + 2), True)
                            s(i + 2) = ""
                        End If
                    Else
                        ' Without "the", the day number directly follows the month. A second
                        ' number after it is appended in the same way as above.
                        If i + 2 <= UBound(s) AndAlso IsANumber(s(i + 2), True) Then
                            s(i + 1) = "day:" & WordToNumber(s(i + 1), False) & " " & WordToNumber(s(i + 2), True)
                            s(i + 2) = ""
                        Else
                            s(i + 1) = "day:" & WordToNumber(s(i + 1), True)
                        End If
                    End If
                Case Else
                    ' A clock value such as "7:30" is split at the colon into "HR::7 MN::30". Tags
                    ' created by this loop are excluded so they are not split again.
                    If s(i).Contains(":") Then
                        If Not (s(i).Contains("IND:") Or s(i).Contains("day:") Or s(i).Contains("mnth:")) Then
                            Try
                                Dim ss() As String = Split(s(i), ":")
                                s(i) = "HR::" & WordToNumber(ss(0), False) & " MN::" & WordToNumber(ss(1), False)
                            Catch ex As Exception

                            End Try
                        End If
                    End If
            End Select

        Next

        ' Tokens blanked above leave runs of spaces after joining, so the runs are collapsed
        ' before the tags are searched.
        VCommand = Join(s)
        VCommand = VCommand.Replace("   ", " ")
        VCommand = VCommand.Replace("  ", " ")
        VCommand = VCommand.Trim

        vcl = VCommand.ToLower

        ' get the month first
        Try

            Dim mnth As Integer = -1
            Dim dy As Integer = -1
            Dim y As Integer = Year(Now)

            If vcl.Contains("mnth:") Then
                ' Only two characters after the tag are read. A leading "+" means next month and a
                ' leading "0" means the current month; anything else goes through Val.
                sx = Mid(VCommand, InStr(vcl, "mnth:") + 5, 2)

                If Left(sx, 1) = "+" Then
                    mnth = Month(Now) + 1
                End If

                If Left(sx, 1) = "0" Then
                    mnth = Month(Now)
                End If

                If mnth = -1 Then mnth = CInt(Val(sx.Trim))

                ' Month 13 wraps to January of next year. A month earlier than the current one is
                ' also taken as next year, so "remind me January 5" said in March targets next
                ' January.
                If mnth = 13 Then
                    mnth = 1
                    y = y + 1
                ElseIf Month(Now) > mnth Then
                    ' assume next year then
                    y = y + 1
                End If

                If mnth = -1 Then
                    WriteMon("Warning", "Could not get month from """ & sx & """ of """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
                    Exit Try
                End If
            End If

            ' now get the day
            If vcl.Contains("day:") Then
                ' The day is read from the two characters after "day:", and values outside 1 to 31
                ' abandon the date stage.
                sx = Mid(VCommand, InStr(vcl, "day:") + 4, 2)
                dy = CInt(Val(sx.Trim))

                If dy < 1 Or dy > 31 Then
                    WriteMon("Warning", "Could not get day of the month from """ & sx & """ of """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
                    Exit Try
                End If

                ' get the current day
                If Month(Now) = mnth And Year(Now) = y And Now.Day > dy Then
                    ' must be next year
                    y = y + 1
                End If

            End If

            ' Without a month tag, no calendar date is built and holddate stays unset, so only the
            ' time and day words below decide the reminder time.
            If mnth = -1 Then Exit Try

            ' Invalid dates are rejected before construction, for example day 30 in February,
            ' which New Date would otherwise throw on.
            If DateTime.DaysInMonth(y, mnth) < dy Then
                WriteMon("Warning", "There is no day " & dy.ToString & " in the month of " & MonthName(mnth) & " of " & y.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                Exit Try
            End If

            holddate = New Date(y, mnth, dy)

        Catch ex As Exception
            WriteMon("Error", "Processing future month device voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        ' now check to see if it is a minute
        Try

            ' Only the first tag of each kind is read, two characters at a time. For example,
            ' "HR::7 " gives Val("7") = 7. A missing tag leaves minutes at 0 and the hour at 0.
            If VCommand.ToLower.Contains("mn::") Then
                sx = Mid(VCommand, InStr(VCommand.ToLower, "mn::") + 4, 2)
                minutesint = CInt(Val(sx.Trim))
            End If
            If VCommand.ToLower.Contains("hr::") Then
                sx = Mid(VCommand, InStr(VCommand.ToLower, "hr::") + 4, 2)
                hourint = CInt(Val(sx.Trim))
            End If
        Catch ex As Exception

        End Try

        tomorrow = False
        ' This pass uses the original tokens, not the tagged ones, to find relative offsets, day
        ' words and AM/PM.
        For i = 0 To UBound(vcParts)
            Try
                ' At the end of the array, vcParts(i + 1) throws, and the empty Catch skips that
                ' token. The next check skips phrases that lack a unit word.
                If vcParts(i).Trim.ToLower = "in" And vcParts(i + 1).Trim.ToLower <> "the" Then
                    If UBound(vcParts) < i + 2 Then ' not enough data at end of the string
                        Continue For
                    End If
                    If IsNumeric(vcParts(i + 1).Trim) And (vcParts(i + 2).ToLower.Contains("seconds") Or vcParts(i + 2).ToLower.Contains("minute") Or vcParts(i + 2).ToLower.Contains("hour") Or vcParts(i + 2).ToLower.Contains("day")) Then
                        'got a relative time/date
                        amount = CInt(Val(vcParts(i + 1).Trim))
                        ' A relative amount sets holdtime directly from Now, for example "in 90
                        ' minutes" at 14:00 gives 15:30. The clock-time stage below is then
                        ' skipped because holdtime is already set.
                        If amount < 1 Then Continue For
                        Select Case vcParts(i + 2).Trim.ToLower
                            Case "seconds"
                                spCustomTimer = New TimeSpan(0, 0, amount)
                                holdtime = Now.Add(spCustomTimer)
                            Case "minutes", "minute"
                                spCustomTimer = New TimeSpan(0, amount, 0)
                                holdtime = Now.Add(spCustomTimer)
                            Case "hours", "hour"
                                spCustomTimer = New TimeSpan(amount, 0, 0)
                                holdtime = Now.Add(spCustomTimer)
                            Case "days", "day"
                                spCustomTimer = New TimeSpan(amount, 0, 0, 0)
                                holdtime = Now.Add(spCustomTimer)
                            Case Else
                                Continue For
                        End Select
                    End If
                End If
            Catch ex As Exception
            End Try
            Select Case vcParts(i).Trim.ToLower
                Case "today", "tomorrow"
                    longSpecfic = vcParts(i).Trim.ToLower
                ' A weekday name is recorded for the day calculation. A preceding "next" sets the
                ' tomorrow flag.
                Case DayNames(0), DayNames(1), DayNames(2), DayNames(3), DayNames(4), DayNames(5), DayNames(6)
                    longSpecfic = vcParts(i).Trim.ToLower
                    If i > 0 Then
                        If vcParts(i - 1).Trim.ToLower = "next" Then
                            tomorrow = True
                        End If
                    End If
                Case "am", "a.m."
                    If i > 0 AndAlso (vcParts(i - 1).Contains(":") OrElse IsANumber(vcParts(i - 1), False)) Then myStatus = "AM"
                Case "pm", "p.m."
                    myStatus = "PM"
            End Select
        Next

        Dim holddelta As String = ""
        Dim holdspan As New TimeSpan
        Dim holdtomorrow As Boolean = False
        Dim tempstr As String = ""
        Try
            ' Builds a clock string onto today's date. For example, hour 7, minute 5 and PM give "
            ' 7:05 PM". The minute is zero-padded so Date.Parse reads it correctly.
            If holdtime = Nothing Then ' was a specific time - parse the hour, minute, and status part out of the voice command text
                tempstr = " " & hourint.ToString & ":" & IIf(Len(minutesint.ToString) = 1, "0" & minutesint.ToString, minutesint.ToString) & " " & myStatus.ToUpper
                holdtime = Date.Parse(Now.ToLongDateString & tempstr)
            End If
        Catch ex As Exception
            WriteMon("Error", "Processing future time reminder voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        Try
            ' With no day word, the reminder defaults to today. A time that has already passed is
            ' moved forward below.
            If longSpecfic.Trim = "" Then ' user did not enter any day
                holdtomorrow = True
                longSpecfic = "today"
            End If
            If longSpecfic = "today" Then
                '  Do nothing
            ElseIf longSpecfic = "tomorrow" Then
                holdtime = DateAdd(DateInterval.Day, 1, holdtime)
            Else
                Dim wd As Integer

                ' Finds today's position in DayNames by comparing names, so wd ends up as the
                ' index used for Now.DayOfWeek.
                For i = 0 To 6
                    If DayNames(Now.DayOfWeek) = DayNames(i) Then
                        wd = i
                        Exit For
                    End If
                Next
                ' Counting starts at tomorrow with days = 1 and walks forward, wrapping after
                ' index 6, until the named day is reached. With today at index 1 and the target at
                ' index 3, days ends at 2. Naming today's weekday gives 7, so the reminder lands a
                ' week later, not today.
                Dim days As Integer = 1
                i = wd + 1
                If i > 6 Then
                    i = 0
                End If
                Do While DayNames(i) <> longSpecfic
                    days = days + 1
                    i = i + 1
                    If i > 6 Then
                        i = 0
                    End If
                Loop
                If days = 0 And tomorrow = True Then
                    days = 7
                End If
                holdspan = New TimeSpan(days, 0, 0, 0)
                holdtime = DateAdd(DateInterval.Day, days, holdtime)
            End If
        Catch ex As Exception
            WriteMon("Error", "Processing future day reminder voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        ' A time already past moves to the next day, so "7 am" said at 9 am fires tomorrow at 7
        ' am.
        If holdtime < Now Then holdtime = DateAdd(DateInterval.Day, 1, holdtime)

        Dim holdtimestr As String = ""

        Dim dt As String = ""

        ' An explicit calendar date replaces the day part but keeps the time of day worked out
        ' above. The two parts are joined as strings and parsed again.
        If holddate <> Nothing Then
            holdtimestr = holddate.ToLongDateString & " " & holdtime.ToLongTimeString
            holdtime = Date.Parse(holdtimestr)
        End If

        Try
            ' The reminder is only scheduled when a time was actually produced. A zero-length
            ' result is never handed to CreateDelayedVoiceRemindAction.
            If holdtime > Nothing Then
                holddelta = CreateDelayedVoiceRemindAction(holdtime, reminderstring, rp)
            End If
        Catch ex As Exception
            WriteMon("Error", "Executing future period reminder voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same extraction as the first stage of VoiceCommandReminder: the text after the last
    ''' "IND:" token, otherwise after "reminder" or "remind me", with a leading "to " or "that "
    ''' removed. It does not look up the person, so a bad index still returns text. An empty string
    ''' comes back when nothing matches.
    ''' </summary>
    Public Function VoiceCommandGetReminderText(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String) As String

        Dim vcl As String = VCommand.ToLower
        Dim v As Integer
        Dim g As String = ""

        Dim x() As String

        Dim inx As String = ""
        Dim i As Integer
        Dim specificIndex As Boolean = False

        x = Split(VCommand, " ")

        Try

            ' find if there is an "IND:" section at the start of the text
            ' if there is then skip it and process the rest of the text
            For i = 0 To UBound(x)

                If x(i) Is Nothing Then x(i) = ""

                If x(i).Trim.ToUpper.StartsWith("IND:") Then
                    specificIndex = True
                    inx = Mid(x(i).Trim, 5)
                    v = InStr(VCommand, x(i).Trim)
                    ' As in VoiceCommandReminder, the loop keeps going after a match, so the text
                    ' comes from the last "IND:" token.
                    g = Mid(VCommand, v + Len(x(i).Trim)).Trim

                End If
            Next

            If specificIndex = False Then
                v = InStr(vcl, "reminder")
                If v <> 0 Then
                    g = Mid(VCommand, v + 9)
                Else
                    v = InStr(vcl, "remind me")
                    If v <> 0 Then
                        g = Mid(VCommand, v + 10)
                    End If
                End If

            End If

            g = g.Trim

            If g.ToLower.StartsWith("to ") Then g = Mid(g, 4)
            If g.ToLower.StartsWith("that ") Then g = Mid(g, 6)

        Catch ex As Exception
            WriteMon("Error", "Processing reminder voice command reminder text: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True, 0, 0)
            ' Callers get an empty string on any failure, the same result as a command with no
            ' reminder keyword.
            Return ""
        End Try

        Return g
    End Function

#End Region

#End Region

End Module
End Namespace
