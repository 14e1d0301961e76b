' Turns one spoken phrase into a numeric command code and passes it to Recognize, or tells gSpeech
' that nothing matched. RecognizeRaw first lets the optional check_vcmd2.vb and then check_vcmd.vb
' scripts take over the phrase. If neither does, it normalizes the text, tries event phrases,
' converts spoken numbers and times to digits, and classifies device and reminder commands by
' their first word. The SpeechResponse placed in gSpeech.ResponseObject at the start is shared
' state: RecognizeRaw and ReplaceReminderStrings set its ResponseType, and it is also handed to
' the event, cancel and device helpers.
Imports System.Math

Imports Scheduler
Imports HomeSeerAPI

Namespace SyvoNia
Partial Public Class clsVR

    ''' <summary>
    ''' Every path returns an empty string. The outcome travels through the dispatch at the end,
    ''' through WebUIJSONPage.SpeakPhrase, and through the shared SpeechResponse. In i, 0 means no
    ''' command code has been found yet.
    ''' </summary>
    Function RecognizeRaw(ByVal rawphrase As String, ByVal host As String, ByVal instance As String, ByVal quser As String, ByVal deviceid As String, ByVal source As String) As String
        Dim i As Integer
        Dim processvalid As Boolean = False

        ' A new response is made for each call, so a ResponseType from an earlier phrase cannot
        ' carry over. The local response and gSpeech.ResponseObject are the same object.
        gSpeech.ResponseObject = New SpeechResponse
        Dim response As SpeechResponse = gSpeech.ResponseObject
        response.InitialPhrase = rawphrase

        Dim devlist As SortedList = BuildDeviceList(quser, False)
        Dim phrase As String = rawphrase.Trim.ToLower
        Dim num As Integer = 0

        Console.WriteLine("Raw:" & rawphrase)

        ' First, check if there is a script that is called check_vcmd2. If there is, do that one, otherwise check_vcmd to see if there is an override. This also includes the deviceid that it came from if received from a device
        Dim OverridePhrase As String

        ' Both override scripts can run. check_vcmd2.vb gets the raw phrase, device id and source;
        ' if it returns an empty string, check_vcmd.vb still runs with the raw phrase alone. A
        ' non-empty result goes to SpeakPhrase and ends recognition with nothing dispatched.
        If Dir(FixPath(gExePath & "\scripts\check_vcmd2.vb")) <> "" Then
            fDEBUG_VR("Recognize_Microphone: Running check_vcmd2.vb")
            Try
                OverridePhrase = CStr(TriggerRunScript("check_vcmd2.vb", True, 1, host, True, "", "", -1, "", New Object() {rawphrase, deviceid, source}, 0, True))
                If OverridePhrase <> "" Then
                    WebUIJSONPage.SpeakPhrase = OverridePhrase
                    Return ""
                End If
            Catch ex As Exception
                ' A failing script is only logged, and recognition carries on as if it had
                ' returned nothing.
                WriteMon("Error", "Running check_vcmd2.vb script: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End If

        If Dir(FixPath(gExePath & "\scripts\check_vcmd.vb")) <> "" Then
            fDEBUG_VR("Recognize_Microphone: Running check_vcmd.vb")

            Try
                OverridePhrase = CStr(TriggerRunScript("check_vcmd.vb", True, 1, host, True, "", "", -1, "", rawphrase, 0, True))
                If OverridePhrase <> "" Then
                    WebUIJSONPage.SpeakPhrase = OverridePhrase
                    Return ""
                End If
            Catch ex As Exception
                WriteMon("Error", "Running check_vcmd.vb script: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End If

        ' Normalization works on the lowercased copy, after the scripts have seen the raw text.
        ' Turning % into its own word splits "50%" into "50" and "percent".
        phrase = phrase.Replace("%", " percent ")
        phrase = phrase.Replace("  ", " ") 'Replaced with a single instance of the double spaces
        phrase = phrase.Replace("-", " ")
        phrase = phrase.Trim()

        WriteMon("Info", "Heard: " & phrase, "", 0, "HomeSeer", 0, True, 0, 0)

        Dim words() As String = phrase.Split(" ")

        ' A first word of yes or no gives the fixed codes 94001 or 94002, and any other first word
        ' clears mDoIt. The event, cancel and all branches below can still replace these codes.
        Select Case words(0)
            Case "yes"
                i = 94001
            Case "no"
                i = 94002
            Case Else
                mDoIt = False
        End Select

        ' And binds tighter than Or, so this reads as ("run the " and "event") or "run event".
        ' When no events exist, i is set to 1 so the device search below is skipped.
        If phrase.Contains("run the ") And phrase.Contains("event") Or phrase.Contains("run event") Then
            Dim events = EventManager.GetEvents("All Groups", "All Types")
            If events IsNot Nothing AndAlso events.Count > 0 Then
                i = ReplaceEventNames(events, words, phrase, response)
            Else
                response.ResponseType = eResponseType.EVENTS_NOT_FOUND
                i = 1
            End If

        ElseIf phrase.Contains("cancel the event") Or phrase.Contains("cancel event") Then
            i = CancelEvents(phrase, response, quser)

        ElseIf words.Contains("all") Then
            ' Any phrase containing the word all gets 90051 and skips both the trigger phrase
            ' check and the device search.
            i = 90051

        ElseIf i = 0 Then
            ' Only reached when no earlier branch set a code, so a leading yes or no is never
            ' tested against event trigger phrases.
            i = CheckVRMatchForEvent(phrase)
            If i <> 0 Then
                words = phrase.Split(" ")
                response.ResponseType = eResponseType.PHRASE_TRIGGER_SUCCESS
            End If

        End If

        ' Convert spoken numbers and times into digits
        For idx As Integer = 0 To words.Count - 1
            ' Changing idx inside the For loop skips words already folded into a time. Consumed
            ' words become empty strings and are squeezed out after the loop.
            If IsANumber(words(idx), False) Then
                If idx + 2 < words.Count Then
                    ' Three words where the middle and third are numbers too and the middle one is
                    ' not "at" become hour:minutes. The minutes come from the last two words read together.
                    If IsANumber(words(idx + 2), False) And IsANumber(words(idx + 1), False) And words(idx + 1) <> "at" Then
                        ' If WordToNumber gives 7 for seven and 35 for thirty five, "seven thirty
                        ' five" becomes "7:35" followed by two empty words.
                        words(idx) = CStr(WordToNumber(words(idx), False)) & ":" & CStr(WordToNumber(words(idx + 1) & " " & words(idx + 2), False))
                        words(idx + 1) = ""
                        words(idx + 2) = ""
                        idx = idx + 2
                    ElseIf words(idx + 2) = "a.m." Or words(idx + 2) = "p.m." Or words(idx + 2) = "o'clock" Then
                        words(idx) = CStr(WordToNumber(words(idx), False)) & ":" & CStr(WordToNumber(words(idx + 1), False))
                        words(idx + 1) = ""
                        idx = idx + 1
                    End If
                End If
            End If
            ' This also runs on the word idx points at after a time was built, and on numbers the
            ' three-word test left alone.
            If IsANumber(words(idx), False) Then
                If idx + 1 < words.Count Then
                    If IsANumber(words(idx + 1), False) Then
                        ' Two numbers in a row are first read together. A combined value above 12
                        ' replaces both, so a pair reading as 25 gives "25". Otherwise each word
                        ' is converted alone and the two are joined with a colon as hours and
                        ' minutes.
                        num = WordToNumber(words(idx) & " " & words(idx + 1), False)
                        If Not (num > 12) Then
                            words(idx) = CStr(WordToNumber(words(idx), False)) & ":" & CStr(WordToNumber(words(idx + 1), False))
                        Else
                            words(idx) = CStr(num)
                        End If
                        words(idx + 1) = ""
                        idx = idx + 1
                    Else
                        ' A number followed by a non-number, or a number in last place, is simply
                        ' converted to digits.
                        words(idx) = CStr(WordToNumber(words(idx), False))
                    End If
                Else
                    words(idx) = CStr(WordToNumber(words(idx), False))
                End If
            End If
        Next

        ' Each emptied word leaves a run of spaces after joining: one empty word gives two spaces
        ' and two give three. The two Replace calls bring both cases back to one space before the
        ' phrase is split again.
        phrase = String.Join(" ", words)
        phrase = Replace(phrase, "   ", " ")
        phrase = Replace(phrase, "  ", " ")
        phrase = phrase.Trim()
        words = phrase.Split(" ")
        phrase = String.Join(" ", words)

        If i = 0 Then
            ' Device matching runs only when no code was found yet. A missing or empty device list
            ' sets DEVICES_NOT_FOUND and leaves i at 0.
            If devlist IsNot Nothing AndAlso devlist.Count > 0 Then
                Dim strParse As String = ""

                ReplaceDeviceNames(devlist, phrase, processvalid, response)
                ' i is always 0 inside this block, so the test reduces to processvalid, which
                ' starts False and is passed to ReplaceDeviceNames, or the phrase containing
                ' remind.
                If (processvalid And i = 0) Or (phrase.Contains("remind") Or phrase.Contains("reminder")) Then
                    ' Could not find event to run and could not find device. Must not be here to run device or event.
                    If phrase.Contains(" ") Then
                        ' Because the phrase contains a space, Split gives at least two words, so
                        ' words(1) below exists. A one-word phrase ends with NO_COMMAND_IN_PHRASE.
                        words = phrase.Split(" ")
                        strParse = words(0)

                        ' The first word picks the code: 93001 for cancel, codes from 91000 for
                        ' reminders, and codes from 90000 otherwise. Later tests inside a case
                        ' overwrite earlier ones, and a case whose tests all fail leaves i at 0.
                        Select Case strParse
                            Case "cancel" : i = 93001
                            Case "turn", "shut", "lock", "unlock", "open", "close" : i = 90000 : If words.Contains("for") Then i = 90021
                            Case "set", "cet", "dim", "bright", "brighten", "increase", "decrease", "raise", "lower", "change" : i = 90001
                            ' Month names and on start a dated command, so "may" as the first word
                            ' is treated as a month.
                            Case "on", "january", "february", "march", "april", "may", "june", "july", "august", "september", "october", "november", "december"
                                i = 90041 : If phrase.Contains("remind") Or phrase.Contains("reminder") Or phrase.Contains("remind me") Then
                                    i = 91002
                                Else
                                    If words.Contains("set") Or words.Contains("cet") Or words.Contains("dim") Or words.Contains("bright") Or words.Contains("brighten") Or
                                        words.Contains("increase") Or words.Contains("decrease") Or words.Contains("raise") Or words.Contains("lower") Then
                                        i = 90043
                                    End If
                                End If
                            Case "get"
                                i = 90061
                                response.StatusOnly = True
                            Case "in"
                                If phrase.Contains("remind") Or phrase.Contains("reminder") Then
                                    i = 91001
                                Else
                                    If words.Contains("on") Or words.Contains("off") Or words.Contains("lock") Or words.Contains("unlock") Or words.Contains("open") Or words.Contains("close") Then
                                        i = 90011
                                    End If
                                    If words.Contains("set") Or words.Contains("cet") Or words.Contains("dim") Or words.Contains("bright") Or words.Contains("brighten") Or
                                        words.Contains("increase") Or words.Contains("decrease") Or words.Contains("raise") Or words.Contains("lower") Then
                                        ' When both an on/off verb and a level verb appear, this
                                        ' later test wins and the code is 90013.
                                        i = 90013
                                    End If
                                End If
                            Case "at", "next", "today", "tomorrow", "monday", "tuesday", "wednesday", "thursday", "friday", "saturday", "sunday"
                                If phrase.Contains("remind") Or phrase.Contains("reminder") Then
                                    ' Reminders that name a weekday get 91003; other reminders
                                    ' starting this way get 91000.
                                    If words.Contains("monday") Or words.Contains("tuesday") Or words.Contains("wednesday") Or words.Contains("thursday") Or words.Contains("friday") Or
                                        words.Contains("saturday") Or words.Contains("sunday") Then
                                        i = 91003
                                    Else
                                        i = 91000
                                    End If
                                Else
                                    i = 90031
                                    If words.Contains("set") Or words.Contains("cet") Or words.Contains("dim") Or words.Contains("bright") Or words.Contains("brighten") Or
                                        words.Contains("increase") Or words.Contains("decrease") Or words.Contains("raise") Or words.Contains("lower") Then
                                        i = 90033
                                    End If
                                End If
                            Case Else
                                ' Phrases ending in percent or degrees get 90001, the same code as
                                ' the set family, whatever their first word.
                                Select Case words.Last()
                                    Case "percent", "degrees"
                                        i = 90001

                                    Case Else
                                        ' 22APR2008 - Changed code to compensate for "get status of ..."
                                        If phrase.Contains("the status ") Then
                                            i = 90061
                                            response.StatusOnly = True
                                        Else

                                            ' As a last resort, the device named in the phrase is
                                            ' looked up. Its controls are matched against the
                                            ' first two words, then against the last word alone,
                                            ' and either match gives 90000.
                                            Dim dv = VoiceCommandGetDevice(phrase, i, rawphrase)

                                            If GetDeviceCAPIControlMatch(dv, words(0), words(1), "", "") IsNot Nothing Then
                                                i = 90000
                                            ElseIf GetDeviceCAPIControlMatch(dv, words.Last(), "", "", "") IsNot Nothing Then
                                                i = 90000
                                            Else
                                                response.ResponseType = eResponseType.COMMAND_NOT_FOUND
                                            End If

                                        End If
                                End Select
                        End Select
                    Else
                        response.ResponseType = eResponseType.NO_COMMAND_IN_PHRASE

                    End If
                End If
            Else
                response.ResponseType = eResponseType.DEVICES_NOT_FOUND
            End If
        ElseIf response.ResponseType = eResponseType.NO_RESULT Then
            response.ResponseType = eResponseType.EVENT_TRIGGER_SUCCESS
        End If

        If i <> 0 Then

            ' Event and phrase trigger results are kept. Any other type present once a code exists
            ' is replaced with DEVICE_TRIGGER_SUCCESS.
            Select Case response.ResponseType
                Case eResponseType.EVENT_TRIGGER_SUCCESS, eResponseType.PHRASE_TRIGGER_SUCCESS
                Case Else
                    response.ResponseType = eResponseType.DEVICE_TRIGGER_SUCCESS
            End Select

            ' words holds the latest split, so the phrase sent on comes from device matching when
            ' that ran, with numbers already converted.
            phrase = String.Join(" ", words)

            If phrase.Contains("remind") Then phrase = ReplaceReminderStrings(phrase)

            ' Recognize gets the raw phrase, the parsed phrase and the code, with host and
            ' instance joined by a colon into one argument.
            Recognize(rawphrase, phrase, i, host & ":" & instance)
        Else
            ' With no code, speakdev is called with device 0 for the same host:instance.
            gSpeech.speakdev(0, "", False, host & ":" & instance, True, True)
        End If

        Return ""
    End Function
    ''' <summary>
    ''' Only phrases containing via email are changed. The first entry in gReminders order whose
    ''' non-empty label appears in the lowercased phrase has every occurrence replaced by IND: and
    ''' its position. A label Mom at position 2 turns "remind mom via email" into "remind IND:2 via
    ''' email". With no match, NO_USER_FOR_REMINDER goes on the shared response and the phrase comes
    ''' back unchanged.
    ''' </summary>
    Private Function ReplaceReminderStrings(ByVal parsed_phrase As String) As String
        Dim rp As Reminder_People = Nothing
        Dim gotuser As Boolean = False

        If parsed_phrase.Contains("via email") Then
            For i As Integer = 0 To gReminders.Count - 1 ' reminder label(user)
                rp = DirectCast(gReminders.GetByIndex(i), Reminder_People)
                If rp.Label <> "" Then
                    If parsed_phrase.Contains(rp.Label.ToLower) Then
                        ' replace to index no. for firing event
                        parsed_phrase = parsed_phrase.Replace(rp.Label.ToLower, "IND:" & i.ToString)
                        gotuser = True
                        ' Stopping here keeps a later label that also appears in the phrase from
                        ' being replaced too.
                        Exit For
                    End If
                End If
            Next

            If Not gotuser Then
                gSpeech.ResponseObject.ResponseType = eResponseType.NO_USER_FOR_REMINDER
            End If
        End If

        Return parsed_phrase
    End Function
End Class
End Namespace
