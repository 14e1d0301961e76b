' Turns recognized voice-command text into event scheduling and device lookups.
' VoiceCommandEventComplex resolves an evref: token to an event, rewrites spoken clock, month and
' day words into tagged tokens (HR::, MN::, mnth:, day:) that later steps read back by offset, and
' scans the original word list for "in N units", day names and am/pm. The command id picks which
' of these builds the run time, and the result goes to CreateDelayedVoiceEventAction.
' VoiceCommandGetDevice resolves a dvref: token to a device the same way. Problems are logged
' through WriteMon, and processing stops there.
Imports System.Data.SqlClient
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI


Namespace SyvoNia

Partial Module VR_Utilities


#Region "Voice Command Utilities"

    ''' <summary>
    ''' Each stage sits in its own Try, so a failure in one is logged while later stages still run.
    ''' The id then decides which computed value must be set before anything is scheduled: 92001 and
    ''' 92004 need RunAt, 92002 needs RunAt from an "in N units" phrase, 92003 needs FutureDayTime,
    ''' and 92005 only enqueues the event.
    ''' </summary>
    Public Sub VoiceCommandEventComplex(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String, ByVal host As String, ByVal Phone_Line As Integer)
        Dim SHrOut, F_Month, F_Day, F_Year, I As Integer
        Dim Temp As String
        If host Is Nothing Then host = ""
        Dim Temp_Array() As String
        ' #12:00:00 AM# is the default Date, so the later "RunAt = Nothing" tests ask whether any
        ' stage assigned a time.
        Dim RunAt As Date = #12:00:00 AM#
        Dim FutureDayTime As Date = #12:00:00 AM#
        Dim TSDH As Integer
        Dim TS As New TimeSpan(0, 0, 0)
        Dim TSD As New TimeSpan(0, 0, 0)
        Dim AllDayNames() As String = GetDayNameArray(True, False)
        Dim ws As String = ""     'day name to speak
        Dim SMinOut As Integer = 0
        Dim SAMPM As String = ""
        Dim Evref As String = ""
        Dim PhraseLower As String = VCommand.ToLower
        Dim SEvent As EventClass = Nothing
        Dim Ht As Integer
        Dim ref As Integer
        Dim IsNxt As Boolean = False

        ' Temp_Array keeps the original wording. The tagged rewrite below works on a separate
        ' array, so the "in N units", day-name and am/pm scan still sees the spoken words.
        Temp_Array = Split(VCommand, " ")

        Try
            For Ht = 0 To UBound(Temp_Array)
                If Not Temp_Array(Ht) Is Nothing Then
                    If Temp_Array(Ht).Trim.ToLower.StartsWith("evref:") Then
                        Evref = Replace(Temp_Array(Ht).Trim.ToLower, "evref:", "", , , CompareMethod.Binary)
                        Try
                            ' Val reads leading digits only, so "evref:12x" gives 12. A
                            ' non-numeric remainder gives 0, which the next check rejects.
                            ref = Convert.ToInt32(Val(Evref.Trim))
                        Catch ex As Exception
                            ref = 0
                        End Try
                        If ref < 1 Then
                            WriteMon("Warning", "Did not find event reference in voice command """ & VCommand & """", "", 0, "HomeSeer", 0, True, 0, 0)
                            Exit Sub
                        End If
                        Try
                            SEvent = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                        Catch ex As Exception
                            SEvent = Nothing
                        End Try
                        If SEvent Is Nothing Then
                            WriteMon("Warning", "Event reference " & ref.ToString() & " did not find event in voice command """ & VCommand & """", "", 0, "HomeSeer", 0, True, 0, 0)
                            Exit Sub
                        End If
                        ' Only the first evref: token is used.
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            WriteMon("Error", "Processing event voice command event reference: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        Try
            ' Id 92005 queues the event to run now, passing the host, phone line and phrase. The
            ' Select further down then ends the method for this id.
            If id = 92005 Then Trigger.EventEnqueue(SEvent, "Voice Run Trigger (" & SEvent.Name & ")", Now, host, Phone_Line, phrase, False)
        Catch ex As Exception
            WriteMon("Error", "Processing event voice run command: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        Dim words() As String = VCommand.Split(" ")
        For I = 0 To words.Count - 1
            Select Case words(I).ToLower
                Case "one"
                    words(I) = "1"
                Case "a.m."
                    ' A bare hour word before "a.m." or "p.m.", such as "seven", is tagged as HR::
                    ' so the hour reader below finds it. A word that already holds a colon is left
                    ' for the clock-time case.
                    If words(I - 1).Contains(":").Equals(False) Then words(I - 1) = "HR::" & WordToNumber(words(I - 1), False)
                    words(I) = "AM"
                Case "p.m."
                    If words(I - 1).Contains(":").Equals(False) Then words(I - 1) = "HR::" & WordToNumber(words(I - 1), False)
                    words(I) = "PM"
                Case "o'clock"
                    Try
                        words(I - 1) = "HR::" & WordToNumber(words(I - 1), False)
                        words(I) = ""
                    Catch ex As Exception
                    End Try
                Case "january", "february", "march", "april", "may", "june", "july", "august", "september", "october", "november", "december"
                    ' The month name becomes "mnth:" followed by its eMonth value. The words after
                    ' it are folded into one "day:" token, and the words that were used up are
                    ' blanked.
                    words(I) = "mnth:" & CType([Enum].Parse(GetType(eMonth), words(I), True), eMonth)
                    If I + 1 < words.Count AndAlso words(I + 1) = "the" Then
                        If I + 3 < words.Count AndAlso IsANumber(words(I + 3), True) Then
                            words(I + 1) = "day:" & WordToNumber(words(I + 2), True) & " " & WordToNumber(words(I + 3), True)
                            words(I + 2) = ""
                            words(I + 3) = ""
                        ElseIf I + 2 < words.Count Then
                            words(I + 1) = "day:" & WordToNumber(words(I + 2), True)
                            words(I + 2) = ""
                        End If
                    ElseIf I + 1 < words.Count Then
                        If I + 2 < words.Count AndAlso IsANumber(words(I + 2), True) Then
                            ' Without "the", the day may be spoken as two number words. Both are
                            ' joined into the day: token, and the second slot is cleared.
                            words(I + 1) = "day:" & WordToNumber(words(I + 1), False) & " " & WordToNumber(words(I + 2), True)
                            words(I + 2) = ""
                        Else
                            words(I + 1) = "day:" & WordToNumber(words(I + 1), True)
                        End If
                    End If
                Case Else
                    ' Any other word with a colon, except evref and day: tokens, is read as h:mm.
                    ' For example "7:30" becomes "HR::7 MN::30". A word that does not split this
                    ' way stays unchanged.
                    If words(I).ToLower.Contains("evref").Equals(False) And words(I).Contains(":") And Not words(I).StartsWith("day:") Then
                        Try
                            Dim time() As String = Split(words(I), ":")
                            words(I) = "HR::" & WordToNumber(time(0), False) & " " & "MN::" & WordToNumber(time(1), False)
                        Catch ex As Exception
                        End Try
                    End If
            End Select
        Next
        VCommand = String.Join(" ", words)

        ' Blanked words leave runs of spaces after the join. These are collapsed so each tag sits
        ' next to the value that follows it.
        VCommand = VCommand.Replace("   ", " ")
        VCommand = VCommand.Replace("  ", " ")
        VCommand = VCommand.Trim
        PhraseLower = VCommand.ToLower
        Try
            If id = 92003 Then
                ' -1 marks "not given". The year starts at the current year and moves forward when
                ' the date has already passed.
                F_Month = -1
                F_Day = -1
                F_Year = Year(Now)
                ' The offset comes from the rewritten VCommand, the same text Mid reads.
                If PhraseLower.Contains("mnth:") Then
                    Ht = InStr(PhraseLower, "mnth:") + 5
                    Temp = Mid(VCommand, Ht, 2)
                    ' A month value starting with "+" means next month, and one starting with "0"
                    ' means the current month. Any other value is read as a month number.
                    If Left(Temp, 1) = "+" Then
                        F_Month = Month(Now) + 1
                    End If
                    If Left(Temp, 1) = "0" Then
                        F_Month = Month(Now)
                    End If
                    If F_Month = -1 Then F_Month = Convert.ToInt32(Val(Temp.Trim))
                    ' Next month from December comes out as 13, so it wraps to January of the next
                    ' year. A month earlier than the current one also moves to next year. For
                    ' example, in October a March date lands in March of the next year.
                    If F_Month = 13 Then
                        F_Month = 1
                        F_Year += 1
                    ElseIf Month(Now) > F_Month Then
                        F_Year += 1
                    End If
                    If F_Month = -1 Then
                        WriteMon("Warning", "Could not get month from """ & Temp & """ of """ & VCommand & """", "", 0, "HomeSeer", 0, True, 0, 0)
                        Exit Try
                    End If
                End If
                If PhraseLower.Contains("day:") Then
                    Ht = InStr(PhraseLower, "day:") + 4
                    Temp = Mid(VCommand, Ht, 2)
                    ' Mid takes the two characters after "day:" and Val reads them. For example
                    ' "day:9 " gives 9.
                    F_Day = Convert.ToInt32(Val(Temp.Trim))
                    If F_Day < 1 Or F_Day > 31 Then
                        WriteMon("Warning", "Could not get day of the month from """ & Temp & """ of """ & VCommand & """", "", 0, "HomeSeer", 0, True, 0, 0)
                        Exit Try
                    End If
                    ' A day already past in the current month moves a year ahead. For example, on
                    ' 15 June, "june the tenth" gives 10 June of the next year.
                    If Month(Now) = F_Month And Year(Now) = F_Year And Now.Day > F_Day Then F_Year += 1
                End If
                ' If no month or day token was found, the -1 markers reach DaysInMonth or New
                ' Date. Those calls throw, and the Catch below logs the error.
                If Date.DaysInMonth(F_Year, F_Month) < F_Day Then
                    WriteMon("Warning", "There is no day " & F_Day.ToString & " in the month of " & MonthName(F_Month) & " of " & F_Year.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                    Exit Try
                End If
                ' Only the date is kept here. The clock time is merged in later from RunAt.
                FutureDayTime = New Date(F_Year, F_Month, F_Day)
            End If
        Catch ex As Exception
            WriteMon("Error", "Processing future month event voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        Try
            If VCommand.ToLower.Contains("mn::") Then
                ' InStr is 1-based, so adding 4 points just past the tag. Only the first HR:: and
                ' MN:: tags are read, two characters each. For example "HR::7 MN::05" gives hour 7
                ' and minute 5.
                Ht = InStr(VCommand.ToLower, "mn::") + 4
                Temp = Mid(VCommand, Ht, 2)
                SMinOut = Convert.ToInt32(Val(Temp.Trim))
            End If
            If VCommand.ToLower.Contains("hr::") Then
                Ht = InStr(VCommand.ToLower, "hr::") + 4
                Temp = Mid(VCommand, Ht, 2)
                SHrOut = Convert.ToInt32(Val(Temp.Trim))
            End If
        Catch ex As Exception
        End Try


        IsNxt = False
        For I = 0 To UBound(Temp_Array)
            Try
                ' "in the ..." is skipped. Reading past the end of the array throws here, and the
                ' empty Catch ignores it.
                If Temp_Array(I).Trim.ToLower = "in" And Temp_Array(I + 1).Trim.ToLower <> "the" Then
                    If UBound(Temp_Array) < I + 2 Then Continue For
                    If IsANumber(Temp_Array(I + 1).Trim, False) And (Temp_Array(I + 2).ToLower.Contains("seconds") Or Temp_Array(I + 2).ToLower.Contains("minute") Or Temp_Array(I + 2).ToLower.Contains("hour") Or Temp_Array(I + 2).ToLower.Contains("day")) Then
                        ' For example "in 5 minutes" sets RunAt to now plus 5 minutes. Only the
                        ' exact unit words below are accepted, and counts below 1 are ignored.
                        Temp_Array(I + 1) = WordToNumber(Temp_Array(I + 1), False)
                        TSDH = Convert.ToInt32(Val(Temp_Array(I + 1).Trim))
                        If TSDH < 1 Then
                            Continue For
                        End If
                        Select Case Temp_Array(I + 2).Trim.ToLower
                            Case "seconds"
                                TS = New TimeSpan(0, 0, TSDH)
                                RunAt = Now.Add(TS)
                            Case "minutes", "minute"
                                TS = New TimeSpan(0, TSDH, 0)
                                RunAt = Now.Add(TS)
                            Case "hours", "hour"
                                TS = New TimeSpan(TSDH, 0, 0)
                                RunAt = Now.Add(TS)
                            Case "days", "day"
                                TS = New TimeSpan(TSDH, 0, 0, 0)
                                RunAt = Now.Add(TS)
                            Case Else
                                Continue For
                        End Select
                    End If
                End If
            Catch ex As Exception
            End Try

            Select Case Temp_Array(I).Trim.ToLower
                Case "today", "tomorrow"
                    ws = Temp_Array(I).Trim.ToLower
                ' The day names are the same list that is later indexed by DayOfWeek. When several
                ' day words appear, the last one is kept. "next" just before a day name sets
                ' IsNxt.
                Case AllDayNames(0), AllDayNames(1), AllDayNames(2), AllDayNames(3), AllDayNames(4), AllDayNames(5), AllDayNames(6)
                    ws = Temp_Array(I).Trim.ToLower
                    If I > 0 Then
                        If Temp_Array(I - 1).Trim.ToLower = "next" Then IsNxt = True
                    End If
                ' The words am or pm, plain or dotted, set SAMPM. The "a.m." rewrite does not touch
                ' Temp_Array.
                Case "am", "a.m."
                    SAMPM = "AM"
                Case "pm", "p.m."
                    SAMPM = "PM"
            End Select
        Next

        Dim TimeCalc As String = ""
        Dim TSD1 As New TimeSpan(0, 0, 0)
        Dim Tmbool As Boolean = False
        Try
            If id = 92004 Then           'run at time period
                ' Id 92004 needs am/pm and a non-zero hour. Without them it stops without
                ' scheduling.
                If SAMPM = "" Or SHrOut = 0 Then Exit Sub
                If ws.Trim = "" Then
                    ' Tmbool marks that no day was spoken. Only in that case does a time already
                    ' past today roll over to tomorrow, while an explicit "today" keeps the past
                    ' time.
                    Tmbool = True
                    ws = "today"
                End If
                ' The minutes are zero-padded. For example hour 7, minute 5 and PM give " 7:05
                ' PM", which is appended to the long date string and parsed back.
                TimeCalc = " " & SHrOut.ToString & ":" & IIf(Len(SMinOut.ToString) = 1, "0" & SMinOut.ToString, SMinOut.ToString) & " " & SAMPM.ToUpper
                If ws = "today" Then
                    RunAt = Date.Parse(Now.ToLongDateString & TimeCalc)
                    If Tmbool = True Then
                        If RunAt < Now Then
                            TSD1 = New TimeSpan(1, 0, 0, 0)
                            RunAt = Date.Parse(Now.Add(TSD1).ToLongDateString & TimeCalc)
                        End If
                    End If
                ElseIf ws = "tomorrow" Then
                    TSD1 = New TimeSpan(1, 0, 0, 0)
                    RunAt = Date.Parse(Now.Add(TSD1).ToLongDateString & TimeCalc)
                Else
                    Dim Dy As Integer
                    Dim Adj As Integer = 1
                    ' Dy is today's index. The search starts tomorrow with Adj = 1 and counts
                    ' forward until the spoken name matches. For example, on Wednesday "friday"
                    ' passes Thursday and gives Adj = 2. Today's own name comes back as Adj = 7,
                    ' one week out.
                    For I = 0 To 6
                        If AllDayNames(Now.DayOfWeek) = AllDayNames(I) Then
                            Dy = I
                            Exit For
                        End If
                    Next
                    I = Dy + 1
                    If I > 6 Then I = 0
                    While AllDayNames(I) <> ws
                        Adj += 1
                        I += 1
                        If I > 6 Then I = 0
                    End While
                    If Adj = 0 And IsNxt Then Adj = 7
                    TSD1 = New TimeSpan(Adj, 0, 0, 0)
                    RunAt = Date.Parse(Now.Add(TSD1).ToLongDateString & TimeCalc)
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Processing future day event voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        Try
            ' Ids 92001 and 92003 take the clock time on today's date. For 92003 the date part is
            ' replaced below by FutureDayTime.
            If id = 92001 Or id = 92003 Then
                TimeCalc = " " & SHrOut.ToString & ":" & IIf(Len(SMinOut.ToString) = 1, "0" & SMinOut.ToString, SMinOut.ToString) & " " & SAMPM.ToUpper
                RunAt = Date.Parse(Now.ToLongDateString & TimeCalc)
            End If
        Catch ex As Exception
            WriteMon("Error", "Processing future time event voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        Select Case id
            Case 92001
                If RunAt = Nothing Then Exit Sub
            Case 92002
                If RunAt = Nothing Then Exit Sub
            Case 92003
                If FutureDayTime = Nothing Then Exit Sub
            Case 92004
                If RunAt = Nothing Then Exit Sub
            Case 92005
                Exit Sub
        End Select

        Dim SC_tm As String = ""
        Dim SC_DT As String = ""

        ' Ids that pass the gate without setting RunAt default to now. For 92003 with no time
        ' spoken, this means the current time on the future date.
        If RunAt = Nothing Then
            RunAt = Now
        End If

        If Not FutureDayTime = Nothing Then
            ' The date of FutureDayTime and the time of RunAt are joined as text and parsed back
            ' into one moment.
            SC_DT = FutureDayTime.ToLongDateString & " " & RunAt.ToLongTimeString
            RunAt = Date.Parse(SC_DT)
        End If

        Try
            If RunAt > #12:00:00 AM# Then
                ' The event reference found at the start goes with the computed time to
                ' CreateDelayedVoiceEventAction.
                Temp = CreateDelayedVoiceEventAction(RunAt, ref)
            End If
        Catch ex As Exception
            WriteMon("Error", "Executing future period reminder voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Only the first dvref: token is used, and devices are looked up in DeviceListSL under "K"
    ''' plus the reference number. A reference below 1, or one with no matching device, logs a
    ''' warning and returns Nothing. A command without a dvref: token returns Nothing with no
    ''' warning.
    ''' </summary>
    Public Function VoiceCommandGetDevice(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String) As DeviceClass
        Dim Ht As Integer
        Dim Temp As String = ""
        Dim DvRef As Integer
        Dim DV As DeviceClass = Nothing
        Dim Temp_Array() As String
        ' Split with no delimiter argument splits on spaces.
        Temp_Array = Split(VCommand)
        Try
            For Ht = 0 To UBound(Temp_Array)
                If Not Temp_Array(Ht) Is Nothing Then
                    If Temp_Array(Ht).Trim.ToLower.StartsWith("dvref:") Then
                        Temp = Replace(Temp_Array(Ht).Trim.ToLower, "dvref:", "", , , CompareMethod.Binary)
                        Try
                            ' Val reads leading digits, so any trailing text after the number is
                            ' ignored.
                            DvRef = Convert.ToInt32(Val(Temp.Trim))
                        Catch ex As Exception
                            DvRef = 0
                        End Try
                        If DvRef < 1 Then
                            WriteMon("Warning", "Did not find device reference in voice command """ & VCommand & """", "", 0, "HomeSeer", 0, True, 0, 0)
                            Return Nothing
                        End If
                        Try
                            DV = DeviceListSL("K" & DvRef.ToString)
                        Catch ex As Exception
                            DV = Nothing
                        End Try
                        If DV Is Nothing Then
                            WriteMon("Warning", "Device reference " & DvRef.ToString & " did not find device in voice command """ & VCommand & """", "", 0, "HomeSeer", 0, True, 0, 0)
                            Return Nothing
                        End If

                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            WriteMon("Error", "Processing device voice command device reference: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        If DV Is Nothing Then Return Nothing
        Return DV
    End Function

#End Region


End Module
End Namespace
