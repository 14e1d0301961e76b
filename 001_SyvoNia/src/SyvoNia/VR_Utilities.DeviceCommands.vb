' Turns a recognized voice command into device actions, choosing behaviour by the numeric command
' id. Id 90000 finds one device and fires the first control that matches a word of the command.
' Ids 90001 to 90043 rewrite spoken times and dates into HR::, MN::, mnth: and day: tokens, work
' out a target level and optional start and end times from "in", "for" and day words, and then
' either control the device at once or schedule delayed actions. Ids 90061 to 90063 speak a
' device's status, and ids 90051 to 90058 strip filler words down to a location and act on every
' matching light, lamp, door or lock there. Every branch reports through the shared speech
' response object, and only the status branch fills the returned text.
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI.CAPI
Imports HomeSeerAPI.Speech


Namespace SyvoNia
Partial Module VR_Utilities

#Region "Voice Commands"

    ''' <summary>
    ''' VCommand is split on single spaces throughout, id selects the branch, and phrase is passed
    ''' to the device lookup and written to the monitor log. The returned string is empty except for
    ''' status commands, so callers must read the outcome from the shared response object instead.
    ''' </summary>
    Public Function VoiceCommandDevice(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String, Optional ByVal host As String = "") As String
        'ASR version
        VoiceCommandDevice = ""
        ' Target level for dim and set commands. The time branch starts it at 20, "on/lock/open"
        ' sets 100, and "off/unlock/close" sets 0. It is later reused for the current device value
        ' and for the text of the second scheduled event.
        Dim i As Double
        ' Direction of a relative change ("dim" or "brighten"). It is only read when "by" chose a
        ' relative setting.
        Dim x As DEVICE_COMMAND
        ' Shared response object written by every branch. Its Errored flag decides at the end
        ' whether an unmatched command becomes COMMAND_NOT_FOUND.
        Dim sV As SpeechResponse = gSpeech.ResponseObject
        Dim tCAPI As HomeSeerAPI.CAPI.CAPIStatus
        Dim dimLabel As String = ""
        ' Device enumeration walked only by the location-wide branch.
        Dim labels As clsDeviceEnumeration
        Dim foundControl As CAPIControl = Nothing
        Dim customSpokenResponse As String = ""
        ' Set when a weekday name directly follows "next". It is consulted only in the weekday
        ' offset calculation.
        Dim isMultiDimmerCommand As Boolean = False
        Dim dev As DeviceClass = Nothing
        Dim dimFound As Boolean = False
        ' dimSetting picks absolute ("to", "set") or relative ("by") level handling.
        ' percentageSetting makes a relative step a share of the current value.
        Dim dimSetting As DEVICE_COMMAND_SETTING, percentageSetting As DEVICE_COMMAND_SETTING
        Dim elements() As String
        Dim tryCounter As Integer
        ' deviceCommandSuccess records that a word-matched control was already fired, so the
        ' immediate-run step near the end does not fire a second control. commandSuccess drives
        ' the final COMMAND_NOT_FOUND decision.
        Dim deviceCommandfound As Boolean = False
        Dim commandSuccess As Boolean = False
        Dim deviceCommandSuccess As Boolean = False

        Select Case id
            ' Simple on/off family: resolve the device, then fire the first control that any word
            ' of the command names.
            Case 90000
                fDEBUG_VR("Handling DV_VC_ON_OFF, command: " & VCommand)
                Try
                    ' Splitting on single spaces means doubled spaces produce empty elements.
                    ' Those elements simply fail to match any control.
                    elements = Split(VCommand, " ")
                    dev = Nothing
                    Try
                        ' A failing lookup is treated the same as no device found.
                        dev = VoiceCommandGetDevice(VCommand, id, phrase)
                    Catch ex As Exception
                        dev = Nothing
                    End Try
                    If dev Is Nothing Then
                        sV.ResponseType = eResponseType.DEVICE_NOT_FOUND
                        fDEBUG_VR("Exiting VoiceCommandDevice, dv is nothing, device not found.")
                        Exit Select
                    End If
                    fDEBUG_VR("DV=" & dev.HSRef.ToString)
                    ' Words are tried left to right, and each matching case ends the loop with
                    ' Exit For. At most one control is fired per command.
                    For tryCounter = 0 To UBound(elements)
                        Select Case elements(tryCounter)
                            Case "on"
                                foundControl = Nothing
                                Try
                                    ' The word "on" is matched on its own, with the other three
                                    ' match words left empty.
                                    foundControl = GetDeviceCAPIControlMatch(dev, "on", "", "", "")
                                Catch ex As Exception
                                    foundControl = Nothing
                                End Try
                                If foundControl IsNot Nothing Then
                                    deviceCommandfound = True
                                    ' The device's NO_LOG flag both suppresses the monitor entry
                                    ' and is passed to ControlDevice.
                                    If dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) = False Then
                                        WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True, 0, 0)
                                    End If
                                    ControlDevice(foundControl, dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG))
                                    commandSuccess = True
                                    deviceCommandSuccess = True
                                    Exit For
                                End If
                            Case "off"
                                foundControl = Nothing
                                Try
                                    foundControl = GetDeviceCAPIControlMatch(dev, "off", "", "", "")
                                Catch ex As Exception
                                    foundControl = Nothing
                                End Try
                                If foundControl IsNot Nothing Then
                                    deviceCommandfound = True
                                    If dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) = False Then
                                        WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True, 0, 0)
                                    End If
                                    ControlDevice(foundControl, dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG))
                                    commandSuccess = True
                                    deviceCommandSuccess = True
                                    Exit For
                                End If
                            Case Else
                                foundControl = Nothing
                                Try
                                    ' Any other word is tried together with the following word, so
                                    ' two-word control labels can match. For "turn porch light
                                    ' dim" the word "light" is tried as ("light", "dim"). The last
                                    ' word is tried alone because no word follows it.
                                    If tryCounter = elements.GetUpperBound(0) Then
                                        'this is the last word
                                        foundControl = GetDeviceCAPIControlMatch(dev, elements(tryCounter), "", "", "")
                                    Else
                                        'get one word ahead
                                        foundControl = GetDeviceCAPIControlMatch(dev, elements(tryCounter), elements(tryCounter + 1), "", "")

                                    End If
                                Catch ex As Exception
                                    foundControl = Nothing
                                End Try
                                If foundControl IsNot Nothing Then
                                    deviceCommandfound = True
                                    If dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) = False Then
                                        WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True, 0, 0)
                                    End If
                                    ControlDevice(foundControl, dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG))

                                    deviceCommandSuccess = True
                                    commandSuccess = True
                                    Exit For
                                End If
                        End Select


                    Next


                Catch ex As Exception
                    ' Any unexpected failure in this branch is logged with Erl and the command's
                    ' id. The response stays unset, so the final check reports COMMAND_NOT_FOUND.
                    WriteMon("Error", "Handling device voice command type " & id.ToString & ", exception: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                End Try
            ' Level and time family. Ids 90041 to 90043 also take a calendar date, and ids 90031
            ' to 90043 also take a clock time or day name. Ids 90011 to 90023 use only relative
            ' "in" and "for" offsets.
            Case 90001, 90011, 90012, 90013, 90021, 90022, 90023, 90031, 90032, 90033, 90041, 90042, 90043
                Dim startTime As Date = Nothing
                Dim endTime As Date = Nothing
                Dim futureDate As Date = Nothing
                Dim transitionTimeSpan As TimeSpan = New TimeSpan(0, 0, 0)
                Dim deltaTimeSpan As TimeSpan = New TimeSpan(0, 0, 0)
                ' Day names used both to match spoken words and, later, indexed by Now.DayOfWeek.
                ' The code therefore relies on seven entries in DayOfWeek order.
                Dim Days() As String = GetDayNameArray(True, False)
                Dim dayName As String = ""
                Dim ampm As String = "AM"
                Dim argum As String = ""
                Dim hr As Integer, mn As Integer, dayIndex As Integer, timeAmount As Integer
                ' elements is split from the command before normalization, so the word scan below
                ' sees the raw spoken words. The token searches use the rewritten VCommand.
                elements = Split(VCommand, " ")
                ' Fallback level used when no number is spoken or a parsed number is negative.
                i = 20 'dim directive default value
                ' Normalization pass. Clock and date words are turned into tagged tokens, and
                ' words a token has consumed are blanked so the rejoin below drops them.
                Dim stWords = VCommand.Split(" "c)
                Dim word As String
                Dim j As Integer
                For j = 0 To stWords.Count - 1
                    word = stWords(j).ToLower
                    Select Case word
                        ' Spoken "one" becomes the digit, so later numeric checks accept it.
                        Case "one"
                            stWords(j) = "1"
                        Case "a.m."
                            ' The word before "a.m." becomes an hour token unless it already holds
                            ' a colon time. For example, "at 7 a.m." becomes "at HR::" followed by
                            ' WordToNumber("7") and then "AM".
                            If Not stWords(j - 1).Contains(":") Then stWords(j - 1) = "HR::" & WordToNumber(stWords(j - 1), False)
                            stWords(j) = "AM"
                        Case "p.m."
                            If Not stWords(j - 1).Contains(":") Then stWords(j - 1) = "HR::" & WordToNumber(stWords(j - 1), False)
                            stWords(j) = "PM"
                        ' "o'clock" tags the previous word as the hour and is itself blanked. Any
                        ' failure is ignored, and the words are then left as they were.
                        Case "o'clock"
                            Try
                                stWords(j - 1) = "HR::" & WordToNumber(stWords(j - 1), False)
                                stWords(j) = ""
                            Catch : End Try
                        Case "january", "february", "march", "april", "may", "june", "july", "august", "september", "october", "november", "december"
                            ' A month name becomes "mnth:" followed by the integer value of the
                            ' matching eMonth member, parsed case-insensitively.
                            stWords(j) = "mnth:" & CInt(CType([Enum].Parse(GetType(eMonth), stWords(j), True), eMonth))
                            ' After a month name, "the" plus one or two number words, or one or
                            ' two number words alone, become a single day: token. For example,
                            ' "the twenty first" is consumed into day: built from both words, and
                            ' the consumed words are blanked.
                            If j + 1 < stWords.Count AndAlso stWords(j + 1) = "the" Then
                                If j + 3 < stWords.Count AndAlso IsANumber(stWords(j + 3), True) Then
                                    stWords(j + 1) = "day:" & WordToNumber(stWords(j + 2), True) & " " & WordToNumber(stWords(j + 3), True)
                                    stWords(j + 2) = ""
                                    stWords(j + 3) = ""
                                ElseIf j + 2 < stWords.Count Then
                                    stWords(j + 1) = "day:" & WordToNumber(stWords(j + 2), True)
                                    stWords(j + 2) = ""
                                End If
                            ElseIf j + 1 < stWords.Count Then
                                If j + 2 < stWords.Count AndAlso IsANumber(stWords(j + 2), True) Then
                                    stWords(j + 1) = "day:" & WordToNumber(stWords(j + 1), False) & " " & WordToNumber(stWords(j + 2), True)
                                    stWords(j + 2) = ""
                                Else
                                    stWords(j + 1) = "day:" & WordToNumber(stWords(j + 1), True)
                                End If
                            End If
                        Case Else
                            ' Any other word containing a colon is taken as h:mm and rewritten to
                            ' an HR:: and MN:: pair. day: and mnth: tokens, which may be written
                            ' ahead of the loop position, and DVREF tokens are excluded so they
                            ' are not re-split. HR:: tokens are only written to earlier positions,
                            ' so the loop never revisits them.
                            If stWords(j).Contains(":") Then
                                If Not (stWords(j).Contains("DVREF") Or stWords(j).Contains("day:") Or stWords(j).Contains("mnth:")) Then
                                    Try
                                        Dim newTime() As String = Split(stWords(j), ":")
                                        stWords(j) = "HR::" & WordToNumber(newTime(0), False) & " MN::" & WordToNumber(newTime(1), False)
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                    End Select
                Next
                ' Rejoin the words and collapse the extra spaces that blanked words leave behind.
                ' This keeps device matching and token offsets working.
                VCommand = String.Join(" ", stWords)
                VCommand = VCommand.Replace("   ", " ")
                VCommand = VCommand.Replace("  ", " ")
                VCommand = VCommand.Trim
                dev = Nothing
                Try
                    ' The device lookup runs on the normalized command, not the raw words.
                    dev = VoiceCommandGetDevice(VCommand, id, phrase)
                Catch ex As Exception
                    dev = Nothing
                End Try
                If dev Is Nothing Then
                    sV.ResponseType = eResponseType.DEVICE_NOT_FOUND
                Else
                    Try
                        ' Calendar date handling for 90041 to 90043 runs first so that futureDate
                        ' is ready when the clock time is merged in below.
                        If (id >= 90041 And id <= 90043) Then
                            'These optional items are date related and must happen before other time related audits

                            Dim selectedMonth As Integer = -1, selectedDay As Integer = -1
                            Dim selectedYear As Integer = Year(Now)
                            If VCommand.ToLower.Contains("mnth:") Then
                                'we found it now go until we find the next command or space
                                argum = Mid(VCommand, InStr(VCommand.ToLower, "mnth:") + 5, 2)

                                ' A leading "+" means next month. December rolls over to month 1
                                ' of the following year.
                                If Left(argum, 1) = "+" Then selectedMonth = Month(Now) + 1

                                If selectedMonth = 13 Then
                                    selectedMonth = 1
                                    selectedYear += 1
                                End If

                                ' A leading "0" means the current month.
                                If Left(argum, 1) = "0" Then
                                    selectedMonth = Month(Now)
                                End If
                                ' An explicit month earlier than the current month is taken as
                                ' next year. For example, in October "mnth:3" gives March of next
                                ' year, while October itself stays in this year.
                                If selectedMonth = -1 Then
                                    selectedMonth = CInt(Val(argum.Trim))
                                    If Month(Now) > selectedMonth Then selectedYear += 1
                                End If
                                If selectedMonth = -1 Then
                                    WriteMon("Warning", "Could not get month from """ & argum & """ of """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
                                    Exit Try
                                End If
                            End If
                            'see if we have a day of this month to find
                            If VCommand.ToLower.Contains("day:") Then
                                ' The day number is read the same way, two characters after
                                ' "day:". Values outside 1 to 31 abandon the date and log a
                                ' warning.
                                argum = Mid(VCommand, InStr(VCommand.ToLower, "day:") + 4, 2)
                                selectedDay = CInt(Val(argum.Trim))
                                If selectedDay < 1 Or selectedDay > 31 Then
                                    WriteMon("Warning", "Could not get day of the month from """ & argum & """ of """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
                                    Exit Try
                                End If
                                ' A day in the current month that has already passed moves to the
                                ' same month next year. For example, on the 20th, "day:5" resolves
                                ' to next year.
                                If Month(Now) = selectedMonth And Year(Now) = selectedYear Then
                                    'make sure this day has not passed
                                    If Now.Day > selectedDay Then
                                        selectedYear += 1
                                    End If
                                End If
                            End If
                            ' Rejects impossible dates, such as day 31 in a 30-day month, before
                            ' constructing the Date.
                            If DateTime.DaysInMonth(selectedYear, selectedMonth) < selectedDay Then
                                WriteMon("Warning", "There is no day " & selectedDay.ToString & " in the month of " & MonthName(selectedMonth) & " of " & selectedYear.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                                Exit Try
                            End If
                            ' futureDate supplies only the calendar part. The time of day is
                            ' merged in later from startTime.
                            futureDate = New Date(selectedYear, selectedMonth, selectedDay)

                        End If
                    Catch ex As Exception
                        WriteMon("Error", "Processing future month device voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                    End Try
                    Try
                        ' Hour and minute come from the HR:: and MN:: tokens, two characters each,
                        ' with Val trimming trailing text. "HR::7 AM" yields 7. A missing token
                        ' leaves the value at 0.
                        If VCommand.ToLower.Contains("mn::") Then
                            'we found it now go until we find the next command or space
                            argum = Mid(VCommand, InStr(VCommand.ToLower, "mn::") + 4, 2)
                            mn = CInt(Val(argum.Trim))
                        End If
                        If VCommand.ToLower.Contains("hr::") Then
                            'we found it now go until we find the next character or space
                            argum = Mid(VCommand, InStr(VCommand.ToLower, "hr::") + 4, 2)
                            hr = CInt(Val(argum.Trim))
                        End If
                    Catch ex As Exception

                    End Try
                    ' Word scan over the raw words. It collects the "in" and "for" offsets, the
                    ' level words and the day words, and can fire a control by its label.
                    isMultiDimmerCommand = False
                    For tryCounter = 0 To UBound(elements)

                        Try
                            ' "in <number> <unit>" sets a delayed start, while "in the ..." is
                            ' left for the location words. For example, "in 10 minutes" sets
                            ' startTime to now plus 10 minutes.
                            If elements(tryCounter).Trim.ToLower = "in" And elements(tryCounter + 1).Trim.ToLower <> "the" Then
                                'This is an attempt at a time value
                                If UBound(elements) < tryCounter + 2 Then Continue For

                                If IsANumber(elements(tryCounter + 1).Trim, False) Then
                                    elements(tryCounter + 1) = WordToNumber(elements(tryCounter + 1), False)
                                    If elements(tryCounter + 2).ToLower.Contains("seconds") Or elements(tryCounter + 2).ToLower.Contains("minute") Or elements(tryCounter + 2).ToLower.Contains("hour") Or elements(tryCounter + 2).ToLower.Contains("day") Then
                                        timeAmount = CInt(Val(elements(tryCounter + 1).Trim))
                                        ' A zero or unreadable amount is ignored, and the scan
                                        ' moves on.
                                        If timeAmount < 1 Then Continue For


                                        Select Case elements(tryCounter + 2).Trim.ToLower
                                            Case "seconds"
                                                transitionTimeSpan = New TimeSpan(0, 0, timeAmount)
                                                startTime = Now.Add(transitionTimeSpan)
                                            Case "minutes", "minute"
                                                transitionTimeSpan = New TimeSpan(0, timeAmount, 0)
                                                startTime = Now.Add(transitionTimeSpan)
                                            Case "hours", "hour"
                                                transitionTimeSpan = New TimeSpan(timeAmount, 0, 0)
                                                startTime = Now.Add(transitionTimeSpan)
                                            Case "days", "day"
                                                transitionTimeSpan = New TimeSpan(timeAmount, 0, 0, 0)
                                                startTime = Now.Add(transitionTimeSpan)
                                            Case Else
                                                Continue For
                                        End Select
                                    End If
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            ' "for <number> <unit>" sets how long the change lasts. The end time
                            ' counts from an already-found start time, or from now. Scan order
                            ' therefore matters: in "in 5 minutes for 1 hour" the end is start
                            ' plus 1 hour, but in "for 1 hour in 5 minutes" it is now plus 1 hour.
                            If elements(tryCounter).Trim.ToLower = "for" Then
                                If UBound(elements) < tryCounter + 2 Then Continue For

                                If IsANumber(elements(tryCounter + 1).Trim, False) And (elements(tryCounter + 2).ToLower.Contains("seconds") Or elements(tryCounter + 2).ToLower.Contains("minute") Or elements(tryCounter + 2).ToLower.Contains("hour") Or elements(tryCounter + 2).ToLower.Contains("day")) Then
                                    elements(tryCounter + 1) = WordToNumber(elements(tryCounter + 1), False)


                                    timeAmount = CInt(Val(elements(tryCounter + 1).Trim))
                                    If timeAmount < 1 Then Continue For

                                    Select Case elements(tryCounter + 2).Trim.ToLower
                                        Case "seconds"
                                            deltaTimeSpan = New TimeSpan(0, 0, timeAmount)
                                            ' An unset Date equals Nothing, that is
                                            ' DateTime.MinValue, so "> Nothing" tests whether a
                                            ' start time has been set.
                                            If startTime > Nothing Then
                                                endTime = startTime.Add(deltaTimeSpan)
                                            Else
                                                endTime = Now().Add(deltaTimeSpan)
                                            End If

                                        Case "minutes", "minute"
                                            deltaTimeSpan = New TimeSpan(0, timeAmount, 0)
                                            If startTime > Nothing Then
                                                endTime = startTime.Add(deltaTimeSpan)
                                            Else
                                                endTime = Now().Add(deltaTimeSpan)
                                            End If

                                        Case "hours", "hour"
                                            deltaTimeSpan = New TimeSpan(timeAmount, 0, 0)
                                            If startTime > Nothing Then
                                                endTime = startTime.Add(deltaTimeSpan)
                                            Else
                                                endTime = Now().Add(deltaTimeSpan)
                                            End If

                                        Case "days", "day"
                                            deltaTimeSpan = New TimeSpan(timeAmount, 0, 0, 0)
                                            If startTime > Nothing Then
                                                endTime = startTime.Add(deltaTimeSpan)
                                            Else
                                                endTime = Now().Add(deltaTimeSpan)
                                            End If
                                        Case Else
                                            Continue For
                                    End Select
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                        ' Keyword dispatch for the current word. Level and direction words only
                        ' record settings, while unknown words are tried as control labels.
                        Select Case elements(tryCounter).Trim.ToLower
                            Case "on", "lock", "open"
                                foundControl = Nothing
                                Try
                                    ' Finds the control marked for the On use, passing the spoken
                                    ' word, such as "lock" or "open". Its label is kept in
                                    ' dimLabel for scheduling.
                                    foundControl = GetDeviceCAPIControlMatchByUse(dev, HomeSeerAPI.ePairControlUse._On, elements(tryCounter).Trim.ToLower)
                                Catch ex As Exception
                                    foundControl = Nothing
                                End Try
                                ' The level is set to full even if no control matched. The level
                                ' and scheduling steps below then read i as on.
                                i = 100
                                If foundControl IsNot Nothing Then
                                    dimLabel = foundControl.Label

                                End If

                                Exit Select
                            Case "off", "unlock", "close"
                                foundControl = Nothing
                                Try
                                    foundControl = GetDeviceCAPIControlMatchByUse(dev, HomeSeerAPI.ePairControlUse._Off, elements(tryCounter).Trim.ToLower)
                                Catch ex As Exception
                                    foundControl = Nothing
                                End Try
                                ' Off, unlock and close record level 0 and keep the matching Off
                                ' control's label for scheduling.
                                i = 0
                                If foundControl IsNot Nothing Then
                                    dimLabel = foundControl.Label

                                End If
                                Exit Select
                            Case "dim", "decrease", "lower", "less"
                                x = DEVICE_COMMAND.DECREASE
                            Case "bright", "brighten", "increase", "raise", "more"
                                x = DEVICE_COMMAND.INCREASE
                            Case "to", "set"
                                dimSetting = DEVICE_COMMAND_SETTING.TO
                            Case "by"
                                dimSetting = DEVICE_COMMAND_SETTING.BY
                            Case "degrees"
                                percentageSetting = DEVICE_COMMAND_SETTING.DEGREES
                            Case "percent"
                                percentageSetting = DEVICE_COMMAND_SETTING.PERCENT
                                ' A number right before "percent" is taken as the level and marks
                                ' it as found, so the to/by steps below do not re-read it.
                                If IsNumeric(elements(tryCounter - 1).Trim) Then
                                    i = CInt(Val(elements(tryCounter - 1).Trim))
                                    dimFound = True
                                End If
                                Exit Select

                            Case "today", "tomorrow" 'tomorrow is complicated now
                                dayName = elements(tryCounter).Trim.ToLower
                            ' A weekday word picks the day to schedule on. "next" before it sets
                            ' isMultiDimmerCommand.
                            Case Days(0), Days(1), Days(2), Days(3), Days(4), Days(5), Days(6)
                                dayName = elements(tryCounter).Trim.ToLower
                                If tryCounter > 0 Then
                                    If elements(tryCounter - 1).Trim.ToLower = "next" Then isMultiDimmerCommand = True
                                End If

                            Case "at"
                                'ignore this one
                            Case "am", "a.m."
                                ampm = "AM"
                            Case "pm", "p.m."
                                ampm = "PM"
                            ' "in" was handled by the offset test above and must not be tried as a
                            ' control label.
                            Case "in"


                            Case Else
                                foundControl = Nothing
                                Try
                                    ' Tries the longest phrase available from this word, up to
                                    ' four words, and uses fewer words near the end of the
                                    ' command. A match fires immediately and stops the scan. Words
                                    ' after the match, such as a later "for" clause, are therefore
                                    ' never read.
                                    If tryCounter = elements.GetUpperBound(0) Then
                                        'this is the last word
                                        foundControl = (GetDeviceCAPIControlMatch(dev, elements(tryCounter).ToString, "", "", ""))
                                    Else
                                        'put together a control phrase to test from multiple words 
                                        If tryCounter + 3 <= elements.GetUpperBound(0) Then
                                            foundControl = (GetDeviceCAPIControlMatch(dev, elements(tryCounter), elements(tryCounter + 1), elements(tryCounter + 2), elements(tryCounter + 3)))
                                        Else
                                            If tryCounter + 2 <= elements.GetUpperBound(0) Then
                                                foundControl = (GetDeviceCAPIControlMatch(dev, elements(tryCounter), elements(tryCounter + 1), elements(tryCounter + 2), ""))
                                            Else
                                                'get one word ahead
                                                foundControl = (GetDeviceCAPIControlMatch(dev, elements(tryCounter), elements(tryCounter + 1), "", ""))
                                            End If
                                        End If

                                    End If
                                Catch ex As Exception
                                    foundControl = Nothing
                                End Try

                                ' The checks below still run after this Exit For. Only the
                                ' immediate run at the end is skipped, because
                                ' deviceCommandSuccess is now set.
                                If foundControl IsNot Nothing And Not deviceCommandSuccess Then
                                    deviceCommandfound = True
                                    If dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) = False Then
                                        WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True, 0, 0)
                                    End If
                                    deviceCommandSuccess = True
                                    ControlDevice(foundControl, dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG))
                                    commandSuccess = True
                                    Exit For
                                End If
                        End Select


                    Next
                    If dev Is Nothing Then
                        sV.ResponseType = eResponseType.DEVICE_NOT_FOUND
                        Exit Select
                    End If
                    ' Absolute level. When the scan ran to the end, tryCounter is one past the
                    ' last index, so tryCounter - 1 is the last word. For example, "set hall light
                    ' to 40" reads 40, and "to forty five" combines both number words.
                    If dimSetting = DEVICE_COMMAND_SETTING.TO Then
                        If Not dimFound Then
                            If IsNumeric(elements(tryCounter - 1).Trim) Then
                                i = CInt(Val(elements(tryCounter - 1).Trim))
                                If i < 0 Then i = 20
                            Else
                                'Maybe it's a word
                                If IsANumber(elements(tryCounter - 2), False) Then
                                    i = WordToNumber(elements(tryCounter - 2) & " " & elements(tryCounter - 1), False)
                                Else
                                    i = WordToNumber(elements(tryCounter - 1), False)
                                End If

                            End If
                        End If

                        foundControl = Nothing
                        Try
                            ' Finds the control for the exact level. A request for 100 falls back
                            ' to 99 and then 98 when no 100 control exists. Otherwise the matched
                            ' control is given the exact requested value.
                            foundControl = GetDeviceCAPIControlDimMatch(dev, i)
                            If foundControl Is Nothing And i = 100 Then
                                foundControl = GetDeviceCAPIControlDimMatch(dev, 99)
                                If foundControl Is Nothing Then
                                    foundControl = GetDeviceCAPIControlDimMatch(dev, 98)
                                End If
                            Else
                                foundControl.ControlValue = i
                            End If
                        Catch ex As Exception
                            foundControl = Nothing
                        End Try
                        If foundControl IsNot Nothing Then
                            dimLabel = foundControl.Label

                        End If
                    ElseIf dimSetting = DEVICE_COMMAND_SETTING.BY Then
                        If Not dimFound Then
                            If IsNumeric(elements(tryCounter - 1).Trim) Then
                                i = CInt(Val(elements(tryCounter - 1).Trim))
                                If i < 0 Then i = 20
                            Else
                                'Maybe it's a word
                                If IsANumber(elements(tryCounter - 2), False) Then
                                    i = WordToNumber(elements(tryCounter - 2) & " " & elements(tryCounter - 1), False)
                                Else
                                    i = WordToNumber(elements(tryCounter - 1), False)

                                End If


                            End If
                        End If


                        ' Relative change from the device's current value. With "percent" the step
                        ' is a share of that value: at 60, "by 50 percent" gives a step of 30, so
                        ' an increase reaches 90. The result is clamped to the range 0 to 100.
                        Dim curValue As Double = dev.HSdevValue
                        If percentageSetting = DEVICE_COMMAND_SETTING.PERCENT Then
                            i = (curValue / 100) * i
                        End If
                        Select Case x
                            Case DEVICE_COMMAND.INCREASE
                                curValue = curValue + i
                            Case DEVICE_COMMAND.DECREASE
                                curValue = curValue - i
                        End Select
                        If curValue > 100 Then curValue = 100
                        If curValue < 0 Then curValue = 0


                        foundControl = Nothing
                        Try

                            ' On a miss, the value is stepped down and retried only while it is
                            ' then 99 or 98. A request for 100 therefore tries 100, 99 and 98, and
                            ' any other miss ends with no control.
                            Do
                                foundControl = GetDeviceCAPIControlDimMatch(dev, curValue)
                                If foundControl Is Nothing Then
                                    curValue -= 1
                                    Select Case curValue
                                        Case 99, 98
                                        Case Else
                                            Exit Do
                                    End Select
                                Else
                                    i = curValue
                                    Exit Do
                                End If
                            Loop
                            ' The matched level is written onto the control that will be fired or
                            ' scheduled.
                            If i = curValue Then foundControl.ControlValue = i
                        Catch ex As Exception
                            foundControl = Nothing
                        End Try
                        If foundControl IsNot Nothing Then
                            dimLabel = foundControl.Label

                        End If
                    End If


                    Dim schEvActionStr As String = ""
                    Dim descriptionPhrase As String = ""
                    Dim offsetTimeSpan As TimeSpan
                    Dim usesDaysOfWeek As Boolean = False

                    'find start point for transition from current state
                    If (id >= 90011 And id <= 90023) Then
                        'no previous starting point consideration needed 
                    ElseIf (id >= 90031 And id <= 90043) Then
                        Try
                            ' Without a day word, the time means today, rolling over to tomorrow
                            ' if it has already passed. For example, at 9 PM, "at 7 AM" resolves
                            ' to 7 AM tomorrow.
                            If dayName = "" Then
                                usesDaysOfWeek = True
                                dayName = "today"
                            End If
                            'we need to figure out the next occurrence of this day of the week
                            If (id >= 90031 And id <= 90033) Then

                                'intentionally left blank

                            ElseIf (id >= 90041 And id <= 90043) Then
                                ' Ids 90041 to 90043 always build the time on today's date. The
                                ' spoken calendar date replaces the date part further down.
                                dayName = "today"

                            End If

                            ' Builds the clock text from the parsed tokens, padding the minutes.
                            ' For example, hr 7, mn 5 and PM give "7:05 PM". The start time built
                            ' from this text replaces any start time set by an "in" clause.
                            Dim newTimetext As String = CStr(hr.ToString & ":" & IIf(Len(mn.ToString) = 1, "0" & mn.ToString, mn.ToString) & " " & ampm.ToUpper)

                            newTimetext = " " & newTimetext.ToUpper
                            If dayName = "today" Then

                                ' Joins the current culture's long date text with the clock text
                                ' and parses the result back, so the date format must round-trip
                                ' through DateTime.Parse.
                                startTime = DateTime.Parse(Now.ToLongDateString & newTimetext)
                                If usesDaysOfWeek Then
                                    If startTime < Now Then
                                        offsetTimeSpan = New TimeSpan(1, 0, 0, 0)
                                        startTime = DateTime.Parse(Now.Add(offsetTimeSpan).ToLongDateString & newTimetext)
                                    End If
                                End If
                            ElseIf dayName = "tomorrow" Then
                                offsetTimeSpan = New TimeSpan(1, 0, 0, 0)
                                startTime = DateTime.Parse(Now.Add(offsetTimeSpan).ToLongDateString & newTimetext)
                            Else
                                'we are in trouble assume day of the week
                                Dim searchDayIndex As Integer
                                ' Finds today's position in Days by comparing names, which gives
                                ' Now.DayOfWeek when the names are distinct.
                                For dayIndex = 0 To 6
                                    If Days(Now.DayOfWeek) = Days(dayIndex) Then
                                        searchDayIndex = dayIndex
                                        Exit For
                                    End If
                                Next

                                ' Counts forward from tomorrow until the spoken day name is
                                ' reached, so the offset is 1 to 7. For example, on Monday
                                ' "friday" gives 4, and "monday" gives 7.
                                Dim daysFound As Integer = 1
                                dayIndex = searchDayIndex + 1
                                If dayIndex > 6 Then dayIndex = 0
                                Do Until Days(dayIndex) = dayName
                                    daysFound += 1
                                    dayIndex += 1
                                    If dayIndex > 6 Then dayIndex = 0
                                Loop
                                If daysFound = 0 And isMultiDimmerCommand Then daysFound = 7
                                offsetTimeSpan = New TimeSpan(daysFound, 0, 0, 0)
                                startTime = DateTime.Parse(Now.Add(offsetTimeSpan).ToLongDateString & newTimetext)
                            End If
                            ' If a "for" clause set an end time, it is moved to follow the
                            ' recomputed start by the same duration.
                            If endTime > Nothing Then endTime = startTime.Add(deltaTimeSpan)
                        Catch ex As Exception
                            WriteMon("Error", "Processing future day device voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                        End Try
                    End If


                    'we'll handle the different date and time combination here
                    If (id >= 90041 And id <= 90043) Then
                        ' Combines the spoken date with the parsed times. The end is placed the
                        ' same number of calendar days after futureDate as it was after the start.
                        ' Both dates are compared at 11:00 AM, so the time of day cannot change
                        ' the count. For example, a start at 22:00 on one day and an end at 01:00
                        ' the next give dayCount 1.
                        Dim dayCount As Integer = 0
                        Dim nowTime, actTime As DateTime
                        Dim actDate1, actDate2 As String
                        actDate1 = ""
                        actDate2 = ""
                        ' With a date but no clock time, the current time of day is used.
                        If startTime = Nothing Then startTime = Now
                        If startTime <> Nothing And endTime <> Nothing Then
                            actDate1 = startTime.ToLongDateString
                            actDate2 = endTime.ToLongDateString
                            nowTime = DateTime.Parse(actDate1 & " " & "11:00 AM")
                            actTime = DateTime.Parse(actDate2 & " " & "11:00 AM")
                            dayCount = Math.Abs(actTime.Subtract(nowTime).Days)
                        End If

                        If startTime <> Nothing Then
                            actDate1 = futureDate.ToLongDateString & " " & startTime.ToLongTimeString
                            startTime = DateTime.Parse(actDate1)
                        End If
                        If endTime <> Nothing Then
                            futureDate = futureDate.AddDays(dayCount)
                            actDate2 = futureDate.ToLongDateString & " " & endTime.ToLongTimeString
                            endTime = DateTime.Parse(actDate2)
                        End If
                    End If
                    Try
                        ' Four outcomes follow. With no times, the control runs now unless a label
                        ' match already ran it. With both times, the target is scheduled at the
                        ' start and the current level is restored at the end. With only a start,
                        ' the target is scheduled. With only an end, the target runs now and the
                        ' current level is restored at the end.
                        If startTime = Nothing And endTime = Nothing Then
                            If foundControl IsNot Nothing And Not deviceCommandSuccess Then
                                'just does the one command
                                If dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) = False Then
                                    WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True, 0, 0)
                                End If
                                commandSuccess = True
                                ControlDevice(foundControl, dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG))

                            End If

                        ElseIf startTime > Nothing And endTime > Nothing Then
                            'first fire the starting phase
                            schEvActionStr = CreateDelayedVoiceDeviceAction(dev, startTime, dimLabel)
                            If dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) = False Then
                                WriteMon("ASR", "Device voice command scheduled: " & phrase & " [" & schEvActionStr & "]", "", 0, "HomeSeer", 0, True, 0, 0)
                            End If
                            'Set up the string for the second event fired
                            If i = 0 Then
                                descriptionPhrase = " (Off) " 'So messy and clumsy right now
                            ElseIf i = 99 Or i = 100 Or i = 255 Then
                                descriptionPhrase = " (On) " 'So messy and clumsy right now
                            Else
                                descriptionPhrase = " (Dim " & i.ToString & "%) " 'So messy and clumsy right now
                            End If

                            'currentValue
                            i = dev.HSdevValue
                            foundControl = GetDeviceCAPIControlDimMatch(dev, i)
                            If foundControl IsNot Nothing Then
                                schEvActionStr = CreateDelayedVoiceDeviceAction(dev, endTime, foundControl.Label)
                                If dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) = False Then
                                    WriteMon("ASR", "Device voice command" & descriptionPhrase & "scheduled: " & phrase & " [" & schEvActionStr & "]", "", 0, "HomeSeer", 0, True, 0, 0)
                                End If
                                commandSuccess = True
                            End If
                        ElseIf startTime > Nothing Then
                            'just fire the first scheduled object
                            schEvActionStr = CreateDelayedVoiceDeviceAction(dev, startTime, dimLabel)

                            If dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) = False Then
                                WriteMon("ASR", "Device voice command scheduled: " & phrase & " [" & schEvActionStr & "]", "", 0, "HomeSeer", 0, True, 0, 0)
                            End If
                            commandSuccess = True
                        ElseIf endTime > Nothing Then
                            'just fire the second schedule object
                            Dim currentVal As Integer = CInt(dev.HSdevValue)
                            foundControl = GetDeviceCAPIControlDimMatch(dev, i)
                            If foundControl IsNot Nothing Then
                                If dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) = False Then
                                    WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True, 0, 0)
                                End If

                                ControlDevice(foundControl, dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG))

                                commandSuccess = True
                            End If
                            foundControl = GetDeviceCAPIControlDimMatch(dev, currentVal)
                            If foundControl IsNot Nothing Then
                                schEvActionStr = CreateDelayedVoiceDeviceAction(dev, endTime, foundControl.Label)

                                If dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) = False Then
                                    WriteMon("ASR", "Device voice command" & descriptionPhrase & "scheduled: " & phrase & " [" & schEvActionStr & "]", "", 0, "HomeSeer", 0, True, 0, 0)
                                End If
                                commandSuccess = True
                            End If
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "Executing future/time period device voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                    End Try
                End If

            ' Status query. The status text is HTML-decoded and stripped of markup, and the same
            ' sentence is placed in CustomResponse and returned as the function result.
            Case 90061, 90062, 90063

                Try
                    elements = Split(VCommand, " ")
                    dev = Nothing
                    ' This lookup has no inner Try, so a failure falls to the Catch below, which
                    ' logs it and leaves the branch.
                    dev = VoiceCommandGetDevice(VCommand, id, phrase)
                    If dev Is Nothing Then
                        sV.ResponseType = eResponseType.DEVICE_NOT_FOUND
                        Exit Select
                    End If
                    tCAPI = CAPICode.CAPIGetStatus(dev)
                    sV.ResponseType = eResponseType.CUSTOM
                    sV.CustomResponse = "The status of " & Scheduler.Global_Utils.DeviceName(dev, False, False, False) & " is " & stripHTMLutil(Web.HttpUtility.HtmlDecode(tCAPI.Status))
                    customSpokenResponse = "The status of " & Scheduler.Global_Utils.DeviceName(dev, False, False, False) & " is " & stripHTMLutil(Web.HttpUtility.HtmlDecode(tCAPI.Status))
                    commandSuccess = True
                Catch ex As Exception
                    WriteMon("Error", "Executing device status voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                    Exit Select
                End Try

            ' Location-wide commands. The command is reduced to an action word plus a location,
            ' and every eligible device at that location is then acted on.
            Case 90051 To 90058
                Dim defOnOffLocMsg As String = ""
                Dim dtClass As DateTimeClass = Nothing
                ' Any start or end phrases found in the command are removed before location
                ' parsing, so time words are not mistaken for a location.
                dtClass = Build_Start_And_End_Data(VCommand)

                Dim vcSourceLocation As String
                Try

                    foundControl = Nothing
                    Dim onOffPhrase As String = ""
                    Dim newVCcmd As String = VCommand.Trim.ToLower
                    If dtClass IsNot Nothing Then
                        If dtClass.StartingValue <> Nothing Then newVCcmd = Replace(newVCcmd, dtClass.StartingPhrase, "")
                        If dtClass.EndingValue <> Nothing Then newVCcmd = Replace(newVCcmd, dtClass.EndingPhrase, "")
                    End If

                    ' Filler words are removed as plain substrings. Multi-word phrases such as
                    ' "the lights" are removed before their single words. "all" becomes a space so
                    ' the words beside it stay apart.
                    newVCcmd = Replace(newVCcmd, "turn", "")
                    newVCcmd = Replace(newVCcmd, "shut", "")
                    newVCcmd = Replace(newVCcmd, "all", " ")
                    newVCcmd = Replace(newVCcmd, "the lights", "")
                    newVCcmd = Replace(newVCcmd, "lights", "")
                    newVCcmd = Replace(newVCcmd, "the doors", "")
                    newVCcmd = Replace(newVCcmd, "doors", "")
                    newVCcmd = Replace(newVCcmd, "the lamps", "")
                    newVCcmd = Replace(newVCcmd, "lamps", "")
                    newVCcmd = Replace(newVCcmd, "of the", "")
                    newVCcmd = Replace(newVCcmd, "on the", "")
                    newVCcmd = Replace(newVCcmd, "in the", "")
                    newVCcmd = Replace(newVCcmd, "the", "")
                    newVCcmd = Replace(newVCcmd, "to", "")
                    newVCcmd = Replace(newVCcmd, "    ", " ")
                    newVCcmd = Replace(newVCcmd, "   ", " ")
                    newVCcmd = Replace(newVCcmd, "  ", " ")
                    newVCcmd = newVCcmd.Trim

                    ' Padding with spaces lets " on " and the other action words match as whole
                    ' words at either end. The first matching case wins.
                    newVCcmd = " " & newVCcmd & " "
                    Select Case True
                        Case newVCcmd.Contains(" on ")
                            onOffPhrase = "on"
                        Case newVCcmd.Contains(" off ")
                            onOffPhrase = "off"
                        Case newVCcmd.Contains(" unlock ")
                            onOffPhrase = "unlock"
                        Case newVCcmd.Contains(" lock ")
                            onOffPhrase = "lock"
                        Case newVCcmd.Contains(" dim ") Or newVCcmd.Contains(" set ")
                            onOffPhrase = "dim/set"
                            ' For dim and set, the number before "percent" or "degrees" becomes
                            ' the level, and the number and unit are removed from the text. For
                            ' example, "dim the kitchen lights to 30 percent" leaves i = 30 and,
                            ' after the next step, the location "kitchen".
                            elements = Split(newVCcmd, " ")
                            For tryCounter = 0 To UBound(elements)
                                Select Case elements(tryCounter)
                                    Case "percent", "degrees"
                                        If IsNumeric(elements(tryCounter - 1).Trim) Then
                                            i = CInt(Val(elements(tryCounter - 1).Trim))
                                            If i < 0 Then i = 20
                                        Else
                                            'Maybe it's a word
                                            If IsANumber(elements(tryCounter - 2), False) Then
                                                i = WordToNumber(elements(tryCounter - 2) & " " & elements(tryCounter - 1), False)
                                            Else
                                                i = WordToNumber(elements(tryCounter - 1), False)
                                            End If
                                        End If
                                        'just get first word pattern then exit
                                        newVCcmd = Replace(newVCcmd, elements(tryCounter - 1), "")
                                        newVCcmd = Replace(newVCcmd, elements(tryCounter), "")
                                        Exit For
                                End Select
                            Next

                        Case Else
                            Exit Select
                    End Select

                    Try
                        ' Removes the action word itself, so that only the location remains.
                        newVCcmd = Replace(newVCcmd, " on ", "")
                        newVCcmd = Replace(newVCcmd, " off ", "")
                        newVCcmd = Replace(newVCcmd, " unlock ", "")
                        newVCcmd = Replace(newVCcmd, " lock ", "")
                        newVCcmd = Replace(newVCcmd, " dim ", "")
                        newVCcmd = Replace(newVCcmd, " set ", "")
                        newVCcmd = Replace(newVCcmd, "    ", " ")
                        newVCcmd = Replace(newVCcmd, "   ", " ")
                        newVCcmd = Replace(newVCcmd, "  ", " ")
                        newVCcmd = newVCcmd.Trim
                    Catch
                        newVCcmd = ""
                    End Try

                    ' No location left: the response is flagged as errored so the final check does
                    ' not replace it with COMMAND_NOT_FOUND.
                    If newVCcmd = "" Then
                        sV.ResponseType = eResponseType.NO_LOCATION_FOUND
                        sV.Errored = True
                    End If
                    vcSourceLocation = ""
                    ' Walks every device from the by-name-and-location voice-command request and
                    ' tests each one against the location.
                    labels = Scheduler.Global_Utils.DV_Request(DeviceList_Request.REQ_By_Name_And_Location_VC, "")

                    If labels Is Nothing Then
                        Exit Try
                    Else
                        Do Until labels.Finished
                            dev = labels.GetNext
                            If dev Is Nothing Then Continue Do
                            ' Status-only devices and devices without the voice-command flag are
                            ' skipped. Lock and unlock only reach devices whose name contains
                            ' "door" or "lock", and every other action needs "light" or "lamp" in
                            ' the name.
                            If dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.STATUS_ONLY) Then Continue Do
                            If Not dev.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.SHOW_GENERATE_VOICE_COMMAND) Then Continue Do
                            If (onOffPhrase = "lock" Or onOffPhrase = "unlock") Then
                                If dev.HSName.ToLower.Contains("door") = False And dev.HSName.ToLower.Contains("lock") = False Then
                                    Continue Do
                                End If
                            Else
                                If dev.HSName.ToLower.Contains("light") = False And dev.HSName.ToLower.Contains("lamp") = False Then
                                    Continue Do
                                End If
                            End If
                            Dim isLocation As Boolean = False
                            ' Empty locations are written back as blank strings so the comparisons
                            ' below can trim and lower-case them.
                            If dev.HSLocation Is Nothing Then dev.HSLocation = ""
                            If dev.HSLocation2 Is Nothing Then dev.HSLocation2 = ""
                            ' The remaining text must equal either location on its own, or both
                            ' joined in either order, ignoring case. For example, "Kitchen" and
                            ' "Main" accept "kitchen", "main", "kitchen main" and "main kitchen".
                            Select Case True
                                Case newVCcmd = dev.HSLocation.Trim.ToLower
                                    isLocation = True
                                Case newVCcmd = dev.HSLocation2.Trim.ToLower
                                    isLocation = True
                                Case newVCcmd = (dev.HSLocation & " " & dev.HSLocation2).Trim.ToLower
                                    isLocation = True
                                Case newVCcmd = (dev.HSLocation2 & " " & dev.HSLocation).Trim.ToLower
                                    isLocation = True
                                Case Else
                                    Continue Do
                            End Select
                            If isLocation Then

                                foundControl = Nothing
                                Try
                                    If onOffPhrase = "dim/set" Then
                                        Try
                                            If dtClass IsNot Nothing Then
                                                ' When times are present, the label of the control
                                                ' for the current level is saved first, so the end
                                                ' action can restore it.
                                                foundControl = GetDeviceCAPIControlDimMatch(dev, dev.HSdevValue)
                                                defOnOffLocMsg = foundControl.Label
                                            End If
                                            foundControl = GetDeviceCAPIControlDimMatch(dev, i)
                                            If foundControl Is Nothing And i = 100 Then
                                                foundControl = GetDeviceCAPIControlDimMatch(dev, 99)
                                                If foundControl Is Nothing Then
                                                    foundControl = GetDeviceCAPIControlDimMatch(dev, 98)
                                                End If
                                            Else
                                                foundControl.ControlValue = i
                                            End If
                                        Catch ex As Exception
                                            foundControl = Nothing
                                        End Try
                                    Else
                                        If dtClass IsNot Nothing Then
                                            foundControl = GetDeviceCAPIControlMatch(dev, dev.HSdevValue)
                                            defOnOffLocMsg = foundControl.Label
                                        End If
                                        ' Non-dim actions pick the control by the spoken word with
                                        ' no specific use required.
                                        foundControl = GetDeviceCAPIControlMatchByUse(dev, HomeSeerAPI.ePairControlUse.Not_Specified, onOffPhrase)
                                    End If

                                Catch ex As Exception
                                    foundControl = Nothing
                                End Try

                                If foundControl IsNot Nothing Then
                                    ' Without times the control fires at once. With times, a
                                    ' start-only command is only scheduled, an end-only command
                                    ' fires now and schedules the restore, and a command with both
                                    ' schedules both. The loop continues, so every matching device
                                    ' at the location is handled.
                                    If dtClass Is Nothing Then
                                        'This is the basic command with no delays etc.
                                        ControlDevice(foundControl, True)
                                    Else
                                        Select Case True
                                            Case dtClass.StartingValue <> Nothing And dtClass.EndingValue = Nothing
                                                'only simple start command with no reversal is scheduled
                                                CreateDelayedVoiceDeviceAction(dev, dtClass.StartingValue, foundControl.Label)
                                            Case dtClass.StartingValue = Nothing And dtClass.EndingValue <> Nothing
                                                'in most cases just turn the device on and probably turn off at end value
                                                ControlDevice(foundControl, True)
                                                CreateDelayedVoiceDeviceAction(dev, dtClass.EndingValue, defOnOffLocMsg)
                                            Case Else
                                                'all other cases apply, both start and end values
                                                CreateDelayedVoiceDeviceAction(dev, dtClass.StartingValue, foundControl.Label)
                                                CreateDelayedVoiceDeviceAction(dev, dtClass.EndingValue, defOnOffLocMsg)
                                        End Select
                                    End If
                                    commandSuccess = True
                                    sV.ResponseType = eResponseType.DEVICE_TRIGGER_SUCCESS
                                End If
                            End If
                        Loop
                    End If
                Catch ex As Exception
                    ' Any failure marks the response as errored, with the exception text as the
                    ' custom response.
                    WriteMon("Error", "Device voice command, " & Erl().ToString & " = " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    sV.Errored = True
                    sV.ResponseType = eResponseType.ERROR
                    sV.CustomResponse = "in the Device Voice Command process. " & ex.Message
                End Try
        End Select
        ' A command that fired or scheduled nothing and did not flag an error is reported as not
        ' found.
        If commandSuccess = False And sV.Errored = False Then
            sV.ResponseType = eResponseType.COMMAND_NOT_FOUND
        End If

        ' Only the status branch sets this text, so all other commands return an empty string.
        VoiceCommandDevice = customSpokenResponse
    End Function
#End Region

End Module
End Namespace
