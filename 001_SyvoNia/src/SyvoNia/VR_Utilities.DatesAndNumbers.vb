Imports Scheduler

Namespace SyvoNia
Partial Module VR_Utilities

    ''' <summary>
    ''' Splits the command on single spaces. Words before the command word become a start date, and
    ''' words from "for" or "until" on become an end. Returns Nothing when neither is found.
    ''' </summary>
    Private Function Build_Start_And_End_Data(ByVal VCommand As String) As DateTimeClass

        Dim AllParts() As String

        Dim aDateTime As DateTimeClass = Nothing
        Dim X As Integer = 0
        Dim FirstCommand As Integer = -1
        Dim FirstLast As Integer = -1
        Dim StartingDate As DateTime = Nothing
        Dim EndingDate As DateTime = Nothing
        Dim CurrentPhrase As String = ""

        Dim SR As SpeechResponse
        Dim DayDiff As Integer = 0
        Dim hours As Integer = 0
        Dim IsRecurring As Boolean = False

        ' InitialPhrase and CommandPhrase on this shared response are written on every call. The
        ' qualifying phrases are written only when a date was found.
        SR = Global_Vars2.gSpeech.ResponseObject

        'Loop through the words to build starting and ending dates to capture times and or dates to be used. 

        AllParts = Split(VCommand, " ")

        ' Stops at the first command word. FirstCommand is the index of the word before it and
        ' stays -1 when no command is found, so the search for "for" or "until" then covers the
        ' whole sentence.
        For X = 0 To AllParts.GetUpperBound(0)
            Select Case AllParts(X)

                ' Look for the command. We call these commands because things like turn on allows us to set a date to perform 
                ' an operatation later. I am not convinced we want to assume that is the case. It depends on the device
                ' being controlled. I think we need to deal with that issue when processes the command itself.

                ' Check for the rest of the sentence. Such as how do we know the rest is going to be a qualifier for when it 
                ' is now. When will know in the command phraase when syay lock the door then see if it is a relative time command
                ' in which case we parse it.

                Case "cancel", "turn", "shut", "lock", "unlock", "open", "close", "set", "cet", "dim", "bright", "brighten", "increase", "decrease", "raise", "lower", "change"

                    ' How do we know if we need to position sStart and sEnd
                    FirstCommand = X - 1 : Exit For

            End Select
        Next

        ' The start date is read when at least one word precedes the command word.
        If FirstCommand >= 0 Then
            ' We hit a commmand. So we know we may have to process either a time or a date
            StartingDate = ProcessDate(AllParts, StartingDate, 0, FirstCommand, IsRecurring)
        End If

        'Look for "For" which allows us to mark the end date and time. We now need to recompute everything we added to the commmand processing
        For X = FirstCommand + 1 To AllParts.GetUpperBound(0)
            Select Case AllParts(X)
                Case "for", "until"

                    ' "for" gives a duration added to the base date, and "until" gives an end
                    ' date. Without a start date, both count from Now.
                    If AllParts(X) = "for" Then
                        ' Find the date that it need to happen. In the case of close the garage for the door. The system will want to know which door to be
                        ' closed. So how to response. Basically we need to set the start day into the first cont slot and deal with it.

                        If StartingDate = Nothing Then
                            EndingDate = ProcessTime(AllParts, Now(), X, AllParts.GetUpperBound(0))
                        Else
                            EndingDate = ProcessTime(AllParts, StartingDate, X, AllParts.GetUpperBound(0))
                        End If
                    Else
                        If StartingDate = Nothing Then
                            EndingDate = ProcessDate(AllParts, Now(), X, AllParts.GetUpperBound(0), IsRecurring)
                        Else
                            EndingDate = ProcessDate(AllParts, StartingDate, X, AllParts.GetUpperBound(0), IsRecurring)
                        End If
                    End If

                    FirstLast = X

                    Exit For

            End Select
        Next

        ' Nothing for a DateTime is DateTime.MinValue, so these tests mean "a value was set".
        If StartingDate <> Nothing Or EndingDate <> Nothing Then
            aDateTime = New DateTimeClass
            aDateTime.IsRecurring = IsRecurring
            If StartingDate <> Nothing Then
                CurrentPhrase = ""
                For X = 0 To FirstCommand
                    CurrentPhrase &= AllParts(X) & " "
                Next X
                aDateTime.StartingPhrase = CurrentPhrase.Trim
                aDateTime.StartingValue = StartingDate
            End If
            If EndingDate <> Nothing Then
                CurrentPhrase = ""
                ' The ending phrase begins with "for" or "until" itself.
                For X = FirstLast To AllParts.GetUpperBound(0)
                    CurrentPhrase &= AllParts(X) & " "
                Next X
                aDateTime.EndingPhrase = CurrentPhrase.Trim
                aDateTime.EndingValue = EndingDate
            End If
        End If


        CurrentPhrase = VCommand

        SR.InitialPhrase = CurrentPhrase


        If aDateTime IsNot Nothing Then

            SR.QualifyingPhrase_Pre = aDateTime.StartingPhrase
            SR.QualifyingPhrase_Post = aDateTime.EndingPhrase


            ' Replace removes every occurrence of the phrase and leaves the surrounding spaces, so
            ' CommandPhrase may keep doubled or edge spaces.
            If aDateTime.StartingValue <> Nothing Then CurrentPhrase = Replace(CurrentPhrase, aDateTime.StartingPhrase, "")
            If aDateTime.EndingValue <> Nothing Then CurrentPhrase = Replace(CurrentPhrase, aDateTime.EndingPhrase, "")

        End If

        SR.CommandPhrase = CurrentPhrase

        Return aDateTime

    End Function

    ''' <summary>
    ''' Scans parts from StartIndex to EndIndex inclusive. Each word may change DateVariable, so
    ''' later words build on earlier ones. IsRecurring is set by "every" or "each" and never
    ''' cleared.
    ''' </summary>
    Private Function ProcessDate(ByVal parts() As String, ByVal DateVariable As DateTime, ByVal StartIndex As Integer, ByVal EndIndex As Integer, ByRef IsRecurring As Boolean) As DateTime

        '  RELATIVE TIME COMMANDS
        '*Check for "tomorrow" and "every"

        Dim DayDiff As Integer = 0
        Dim X As Integer = 0
        Dim TodayDayOfWeek As DayOfWeek
        Dim RequestedDayOfWeek As DayOfWeek
        Dim RequestedMonth As eMonth
        Dim ThisMonth As eMonth
        Dim MonthDifference As Integer = 0

        For X = StartIndex To EndIndex

            Select Case parts(X)

                Case "every", "each"

                    ' What happens here. We clearly someone wants to repeat this option. This should result in adding a period item to this 
                    ' schedule device.

                    '   Run every Sunday at 2 PM

                    ' At the front end we are going to have to let the user know that we created a schedule to run this command.
                    ' Then we might use a word such as unschedule to delete it.

                    ' Or we can modify a device in Schedwin. We maybe need to add a method for command deletion or message deletion.

                    IsRecurring = True

                    'May need to set up a different response letting them know that.
                    ' I need to determine if there was a qualifying phrase at the end of the sentence.

                Case "at"   ' Time

                    ' The time is read from this phrase's words only, not from words earlier in
                    ' the sentence.
                    DateVariable = ProcessTime(parts, DateVariable, StartIndex + 1, EndIndex)

                Case "on", "day"


                Case "in"

                    ' Set the time

                    DateVariable = ProcessTime(parts, DateVariable, StartIndex + 1, EndIndex)

                    ' "in" ends the scan, and the remaining words are read only as time.
                    Exit For

                Case "january", "february", "march", _
                    "april", "may", "june", "july", "august", "september", _
                    "october", "november", "december"

                    ' the year, day and time of the month need to be converted.

                    ThisMonth = DateVariable.Month
                    ' Enum.Parse is case-sensitive, and this word is lowercase.
                    RequestedMonth = [Enum].Parse(GetType(eMonth), parts(X))

                    ' Need to know if we are in the past. 

                    If DateVariable > DateTime.MinValue Then
                        If RequestedMonth > ThisMonth Then
                            ' Moves forward to the requested month. When it is not later, the
                            ' shift wraps by 12: values 3 and 1 give 1 + (12 - 3) = 10 months, and
                            ' the same month gives 12.
                            DateVariable = DateAdd(DateInterval.Month, CInt(RequestedMonth) - ThisMonth, DateVariable)
                        Else
                            DateVariable = DateAdd(DateInterval.Month, CInt(RequestedMonth) + (12 - CInt(ThisMonth)), DateVariable)
                        End If
                    Else
                        If DateVariable = DateTime.MinValue Then DateVariable = Now()
                        ' Without a base date, the first of the requested month in the current
                        ' year is used at midnight, even if that month has passed.
                        DateVariable = New Date(DateVariable.Year, CInt(RequestedMonth), 1)
                    End If

                    ' Build in the year check.

                Case "monday", "tuesday", "wednesday", "thursday", "friday", "saturday", "sunday"

                    ' A weekday followed by "the" leaves the date unchanged.
                    If X + 1 <= EndIndex AndAlso parts(X + 1) = "the" Then
                        ' The may be another month. So we need to plan for that.
                    Else
                        'Need to find the next day of the week requested of schedule it
                        TodayDayOfWeek = Now().DayOfWeek
                        ' DayOfWeek member names are capitalized, hence ToProper.
                        RequestedDayOfWeek = [Enum].Parse(GetType(DayOfWeek), ToProper(parts(X)))
                        If RequestedDayOfWeek > TodayDayOfWeek Then
                            DayDiff = RequestedDayOfWeek - TodayDayOfWeek
                        Else
                            ' The same weekday gives 7, so the result is never today. Friday (5)
                            ' to Monday (1) is 7 - 5 + 1 = 3 days. The offset uses today's weekday
                            ' but is added to DateVariable.
                            DayDiff = 7 - TodayDayOfWeek + RequestedDayOfWeek
                        End If
                        If DateVariable = Nothing Then DateVariable = Now()
                        DateVariable = DateAdd(DateInterval.Day, DayDiff, DateVariable)
                    End If

                Case "next", "this"

                    ' Only a weekday after the word is read, as in "next monday"; "this evening" or
                    ' a last "next" leaves the date unchanged.
                    If X + 1 > EndIndex OrElse Not [Enum].IsDefined(GetType(DayOfWeek), ToProper(parts(X + 1))) Then Exit Select
                    'Need to find the next day of the week requested of schedule it
                    TodayDayOfWeek = Now().DayOfWeek
                    RequestedDayOfWeek = [Enum].Parse(GetType(DayOfWeek), ToProper(parts(X + 1)))

                    If RequestedDayOfWeek > TodayDayOfWeek Then
                        DayDiff = RequestedDayOfWeek - TodayDayOfWeek
                    Else
                        DayDiff = 7 - TodayDayOfWeek + RequestedDayOfWeek
                    End If


                    If DateVariable = Nothing Then DateVariable = Now()
                    DateVariable = DateAdd(DateInterval.Day, DayDiff, DateVariable)
                    ' The weekday is skipped so its own case does not add the days again.
                    X = X + 1

                Case "today"

                Case "tomorrow"

                    ' Discards any date or time set by earlier words and gives midnight tomorrow.
                    DateVariable = DateAdd(DateInterval.Day, 1, Now.Date)

                Case Else

                    ' A number word before a date word, as in "twenty first", starts a two-word day.
                    If IsANumber(parts(X), True) OrElse (X + 1 <= EndIndex AndAlso IsANumber(parts(X), False) AndAlso IsANumber(parts(X + 1), True)) Then
                        If X + 1 <= EndIndex Then
                            If IsANumber(parts(X + 1), True) Then
                                ' Two number words are passed in spoken order, as WordToNumber reads
                                ' them, and X skips the second.
                                DayDiff = WordToNumber(parts(X) & " " & parts(X + 1), True)
                                X = X + 1
                            Else
                                DayDiff = WordToNumber(parts(X), True)
                            End If
                        Else
                            DayDiff = WordToNumber(parts(X), True)
                        End If

                        ' With no earlier date the day falls in the current year and month.
                        If DateVariable = Nothing Then DateVariable = Now()
                        If X + 1 <= EndIndex Then
                            If parts(X + 1) = "of" Then
                                ' Before "of" the day is placed in January, so a following month
                                ' name shifts it from January.
                                DateVariable = New Date(DateVariable.Year, 1, DayDiff)
                            Else
                                ' A day of 0 or past the month's end makes New Date throw, and
                                ' nothing here catches it.
                                DateVariable = New Date(DateVariable.Year, DateVariable.Month, DayDiff)
                            End If
                        Else
                            DateVariable = New Date(DateVariable.Year, DateVariable.Month, DayDiff)
                        End If

                        ' Need to verify second, then we can process the value as if it were a time.
                    End If

            End Select

        Next

        ProcessDate = DateVariable

    End Function

    ''' <summary>
    ''' Applies each unit word found to StartDate in turn, or to Now when StartDate is Nothing.
    ''' Returns StartDate unchanged when no unit word is found.
    ''' </summary>
    Private Function ProcessTime(ByVal parts() As String, ByVal StartDate As Date, ByVal StartIndex As Integer, ByVal EndIndex As Integer) As DateTime

        ' We can set the time and then schedule it out.

        ' A check needs to be placed for words such as hour, minute and they will need a numeric value for the ProcessElapsed value.

        'If the time is in "second" format

        Dim I As Integer = 0
        Dim X As Integer = 0
        Dim NewDate As DateTime = Nothing
        ' DateInterval.Year is 0, so Year - 1 is -1. That marks "no unit seen" and sits below
        ' every real interval, so the test further down runs only after a word has set a unit.
        Dim TimeDuration As DateInterval = DateInterval.Year - 1
        Dim ProcessHour As Boolean = False
        Dim WorkingDate As DateTime = Nothing

        NewDate = StartDate

        For I = StartIndex To EndIndex

            TimeDuration = DateInterval.Year - 1

            Select Case parts(I)

                Case "month", "months"

                    TimeDuration = DateInterval.Month

                Case "day", "days"

                    TimeDuration = DateInterval.Day

                Case "hour", "hours"
                    TimeDuration = DateInterval.Hour

                Case "minute", "minutes"
                    TimeDuration = DateInterval.Minute

                Case "second", "seconds"
                    TimeDuration = DateInterval.Second

                Case "a.m."

                    ' Hour + 3, + 4 and + 5 (10, 11, 12) lie past Second. They mark a.m., p.m. and
                    ' o'clock or colon times, which are built into a clock time instead of being
                    ' added with DateAdd.
                    TimeDuration = DateInterval.Hour + 3
                    ProcessHour = True

                Case "p.m."

                    TimeDuration = DateInterval.Hour + 4
                    ProcessHour = True

                Case "o'clock"
                    ' at ten o'ack AM or PM?

                    TimeDuration = DateInterval.Hour + 5
                    ProcessHour = True

                Case Else


                    ' The word after one holding a colon, such as the word after "7:30", sets an
                    ' AM clock time. A colon time that ends the range is never read.
                    If I - 1 > 0 Then
                        If parts(I - 1).Contains(":") Then
                            TimeDuration = DateInterval.Hour + 5
                            ProcessHour = True
                        End If
                    End If
            End Select

            If TimeDuration >= DateInterval.Year Then

                If NewDate = Nothing Then NewDate = Now()
                If ProcessHour Then

                    ' The word before the marker must be digits such as "7" or "7:30", and "7"
                    ' becomes "7:00". Only p.m. adds PM, so o'clock and colon times are read as
                    ' AM. CDate throws on text such as "seven:00", and nothing here catches it.
                    WorkingDate = CDate(NewDate.Date & " " & IIf(parts(I - 1).Contains(":"), parts(I - 1), parts(I - 1) & ":00") & IIf(TimeDuration = DateInterval.Hour + 4, " PM", " AM"))

                    ' A clock time already past moves forward. a.m. and p.m. times move by one
                    ' day. O'clock and colon times move by 12 hours unless at least 12 hours have
                    ' passed.
                    If WorkingDate < Now() Then
                        Select Case TimeDuration
                            ' This situation should not happend since date processing should have resovled the time it needs to occur
                            ' Including if it is in the past of when it needs to occur. The best we can do here is if the time has past for today
                            ' Set the alarm for tomorrow. Rather we do or don't the system has processed the date and time in the past for this day.

                            ' Probably should put in a check to handle if the user is asking to be alerted in ten past 8 PM or in fact 10 past 6. 
                            ' Perhaps if the time is within 12 hours of the time we are asking for then it is today. Otherwise it is tomorrow

                            Case DateInterval.Hour + 3, DateInterval.Hour + 4
                                NewDate = DateAdd(DateInterval.Day, 1, WorkingDate)
                            Case DateInterval.Hour + 5

                                ' At 3 PM, "ten o'clock" gives 10 AM, which is 5 hours past, so
                                ' the result is 10 PM today. At 11 PM it is 13 hours past, so the
                                ' result is 10 AM tomorrow.
                                If DateDiff(DateInterval.Hour, WorkingDate, Now(), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1) >= 12 And (WorkingDate.Date <= Now.Date) Then
                                    NewDate = DateAdd(DateInterval.Day, 1, WorkingDate)
                                Else
                                    NewDate = DateAdd(DateInterval.Hour, 12, WorkingDate)
                                End If


                        End Select
                    Else
                        NewDate = WorkingDate
                    End If

                Else
                    ' The count comes from the word, or the two words, before the unit, as in
                    ' "twenty five minutes". An unreadable count gives 0, so DateAdd leaves the
                    ' date unchanged.
                    If I > 1 Then
                        If IsANumber(parts(I - 2)) Then
                            X = WordToNumber(parts(I - 2) & " " & parts(I - 1))
                        Else
                            X = WordToNumber(parts(I - 1))
                        End If

                    Else
                        X = WordToNumber(parts(I - 1))
                    End If
                    NewDate = DateAdd(TimeDuration, X, NewDate)
                    ' What happens in this case. We schedule the item by the event type. We say delay for X number if intervals. 
                End If
            End If
        Next

        ProcessTime = NewDate

    End Function

    ' Recogize a number received as text
    Public Function IsANumber(ByVal sNumber As String, Optional ByVal IsADate As Boolean = False) As Boolean

        Dim iValue As Integer = 0
        Try

            If IsADate Then

                Dim iDirect As Integer
                Dim iDate As Integer

                Try
                    iDirect = [Enum].Parse(GetType(eNumber), sNumber)
                Catch
                    iDirect = 0
                End Try

                Try
                    sNumber = ConvertDateToNumber(sNumber)

                    iDate = [Enum].Parse(GetType(eNumber), sNumber)
                Catch
                    iDate = 0
                End Try
                ' A word that parses to the same value before and after ordinal conversion counts
                ' as no date number. This covers plain cardinals and digits, so only words whose
                ' value changes through ConvertDateToNumber pass.
                If iDirect = iDate Then
                    iDate = 0
                End If
                iValue = iDate
            Else

                If IsNumeric(sNumber) Then
                    iValue = CInt(sNumber)
                Else
                    iValue = [Enum].Parse(GetType(eNumber), sNumber)
                End If


            End If

        Catch
            iValue = 0
        End Try
        ' Zero, negatives and anything that fails to parse count as not a number.
        Return iValue > 0

    End Function

    Public Function WordToNumber(ByVal sNumber As String, Optional ByVal IsADate As Boolean = False) As Integer

        Dim iValue As Integer = Nothing
        Try

            'Check for a compound number
            Dim parts() As String = sNumber.Split(" ")

            Dim iRealNumber As Integer = 0

            Dim iMultiplier As Integer = 0

            ' Three or more words leave iValue at 0. Any parse failure also returns 0, so callers
            ' cannot tell zero from unreadable input.
            Select Case parts.Length

                Case 1
                    If IsADate Then
                        sNumber = ConvertDateToNumber(sNumber)
                    End If
                    If IsNumeric(sNumber) Then
                        iValue = CInt(sNumber)
                    Else
                        iValue = [Enum].Parse(GetType(eNumber), sNumber)
                    End If

                Case 2

                    If IsADate Then
                        ' Only the second word goes through ordinal conversion.
                        parts(1) = ConvertDateToNumber(parts(1))
                    End If

                    ' Convert the second part of the number
                    iRealNumber = [Enum].Parse(GetType(eNumber), parts(0))
                    iMultiplier = [Enum].Parse(GetType(eNumber), parts(1))

                    ' Use the multiplier
                    If iRealNumber < 10 Then
                        iValue = iRealNumber * iMultiplier
                    Else
                        iValue = iRealNumber + iMultiplier
                    End If

            End Select

        Catch
            iValue = 0
        End Try

        Return iValue

    End Function

    Private Function ConvertDateToNumber(ByVal sNumber As String) As String

        ' Convert from 32nd, 23rd, etc. to just one, twenty, three, etc.
        Select Case sNumber
            Case "first"
                sNumber = "one"
            ' Here "second" always means two.
            Case "second"
                sNumber = "two"
            Case "third"
                sNumber = "three"
            Case "fifth"
                sNumber = "five"
            Case "eighth"
                sNumber = "eight"
            Case "ninth"
                sNumber = "nine"
            Case Else
                ' Every other word has a final "th" removed, so "sixth" becomes "six" and
                ' "twelfth" becomes "twelf", and words not ending in "th" pass unchanged.
                If sNumber.EndsWith("th") Then sNumber = sNumber.Substring(0, sNumber.Length - 2)
        End Select


        Return sNumber
    End Function
End Module
End Namespace
