' Finds device names in a recognized phrase, swaps them for device reference tokens, and passes
' recognition requests to a worker thread. It works on a SortedList of DeviceNames entries of the
' kind BuildDeviceList builds: each accessible device gets lowercased name variants with and
' without its two locations. ReplaceDeviceNames looks for the best-ranked variant in the phrase.
' When the words before the match or a tie between devices leave it unclear, it calls
' Qualify_The_Match, which tests location phrasings and can widen the matched text and add an
' on/off command. The winning text is then replaced with "DVREF:" and the device ref. Recognize
' handles requests from the "json:" host at once and queues all others on RecognitionQueue,
' signalling MREV_Rec so that RecognitionProc, waiting on that signal, dequeues and processes
' them.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Text.RegularExpressions
Imports Scheduler
Imports HomeSeerAPI

Namespace SyvoNia
Partial Public Class clsVR



    ''' <summary>
    ''' Results go back only through the ByRef arguments: parsed_phrase is rewritten, match is set
    ''' True on success but is never reset to False here, and sro gets the response type and, on a
    ''' tie, the ambiguous name.
    ''' </summary>
    Private Sub ReplaceDeviceNames(ByRef devices As SortedList, ByRef parsed_phrase As String, ByRef match As Boolean, ByRef sro As SpeechResponse)
        Dim i As Integer
        Dim j As Integer
        Dim num_words As Integer
        Dim match_found As Boolean
        Dim device1 As DeviceNames
        Dim dnames As DictionaryEntry
        Dim temp_name As String = ""
        Dim new_name As New DeviceMatch
        Dim m_start As Integer = 0
        Dim name_words() As String
        Dim x As String
        Dim ubound_name As Integer
        Dim startRange As Integer
        Dim endRange As Integer
        Dim r_list() As Integer
        Dim found_indirect As Boolean
        Dim j_array As String()
        Dim p_phrase_lower As String
        Dim nam As String


        found_indirect = False

        p_phrase_lower = parsed_phrase.ToLower

        If devices.Count > 0 Then
            ' Stays DEVICE_NOT_FOUND unless a later branch decides otherwise; success overrides it
            ' at the end.
            sro.ResponseType = eResponseType.DEVICE_NOT_FOUND
            For Each dnames In devices
                device1 = CType(dnames.Value, DeviceNames)
                ' A device with a voice command is matched only on that command (combo 5);
                ' otherwise combos 0 to 4 are tried, from both locations plus name down to the
                ' bare name.
                If device1.voice_command <> "" Then
                    startRange = 5
                    endRange = 5
                Else
                    startRange = 0
                    endRange = 4
                End If
                For j = startRange To endRange
                    ' The combo index j also ranks candidates: when word count and length tie, a
                    ' higher j wins, so a voice command outranks any name combination.
                    Select Case j
                        Case 0
                            temp_name = device1.full_name_l1_l2_lowercase
                        Case 1
                            temp_name = device1.location1 & " " & device1.full_name_l2_lowercase
                        Case 2
                            temp_name = device1.full_name_l1_lowercase
                        Case 3
                            temp_name = device1.full_name_l2_lowercase
                        Case 4
                            temp_name = device1.full_name_lowercase
                        Case 5
                            temp_name = device1.voice_command
                    End Select
                    temp_name = Replace(temp_name, "-", " ")        'removes hyphens (-) where we found them
                    temp_name = Replace(temp_name, "_", " ")
                    temp_name = temp_name.Trim

                    name_words = temp_name.Split(" ".ToCharArray) 'sets the size of the name_words array to the number of words in temp_name
                    nam = temp_name
                    ' r_list starts as {0,0}, a window that picks which single space to drop when
                    ' the full name is not found in the phrase.
                    ReDim r_list(1)
                    match_found = False
                    Do
                        j_array = nam.Split(" ".ToCharArray)
                        num_words = j_array.Length

                        ' Plain substring test on the lowercased phrase, so the name need not sit
                        ' on word boundaries.
                        If p_phrase_lower.Contains(nam) Then
                            match_found = True
                            ' More words win. For example, in "turn on the kitchen desk lamp",
                            ' combo 2 "kitchen desk lamp" (3 words) beats combo 4 "desk lamp" (2
                            ' words). A name found only after collapsing a space counts one word
                            ' fewer.
                            If num_words > new_name.WordCount Then
                                new_name.Name = nam
                                new_name.Ref = device1.ref
                                new_name.WordCount = num_words
                                new_name.DeviceCount = 1
                                new_name.ComboIndex = j
                            ElseIf num_words = new_name.WordCount Then
                                ' With equal word counts, the longer text wins; for example,
                                ' "floor lamp" beats "desk lamp" if both appear.
                                If (nam.Length > new_name.Name.Length) Then
                                    new_name.Name = nam
                                    new_name.Ref = device1.ref
                                    new_name.DeviceCount = 1
                                    new_name.ComboIndex = j
                                ElseIf j > new_name.ComboIndex Then
                                    new_name.Name = nam
                                    new_name.Ref = device1.ref
                                    new_name.DeviceCount = 1
                                    new_name.ComboIndex = j
                                Else
                                    ' With the same word count and the same combo index, another
                                    ' device holds an equally ranked name. Ref stays with the
                                    ' device seen first in the list's key order, and the tie is
                                    ' flagged for Qualify_The_Match to resolve.
                                    If j = new_name.ComboIndex Then
                                        new_name.DeviceCount += 1
                                        sro.DeviceName = nam
                                        sro.ResponseType = eResponseType.MULTIPLE_DEVICE_NAMES
                                    End If
                                End If
                            End If
                        Else

                            ' Each failed try drops one space, moving left to right. For "living
                            ' room lamp": "livingroom lamp", then "living roomlamp", then stop
                            ' once r_list(1) reaches the last word index. A one-word name exits at
                            ' once.
                            If r_list(1) <> name_words.GetUpperBound(0) Then
                                'construct the array matched to a string of space delimited words in the correct order
                                If num_words > 1 Then
                                    If r_list(0) = r_list(1) Then
                                        r_list(1) += 1
                                    Else
                                        r_list(0) += 1
                                        r_list(1) += 1
                                    End If
                                    nam = ""
                                    ' The variant is rebuilt from the original words each time,
                                    ' leaving out only the space after word r_list(0), so only one
                                    ' space is ever removed at a time.
                                    For ubound_name = 0 To name_words.GetUpperBound(0)
                                        nam &= name_words(ubound_name)
                                        If ubound_name <> r_list(0) Then nam &= " "
                                    Next
                                    nam = Trim(nam)
                                Else
                                    Exit Do
                                End If
                            Else
                                Exit Do
                            End If

                        End If

                    Loop Until match_found

                Next

            Next
            If new_name.Name <> "" Then
                ' Gets the word just before the match. For "turn on the desk lamp", m_start is 13,
                ' InStrRev from 11 finds the space at 8, and Mid gives " the ", which becomes
                ' "the". A match at the very start counts as "the".
                m_start = InStr(p_phrase_lower, new_name.Name.ToLower)
                If m_start > 2 Then
                    Dim new_m_start As Integer = InStrRev(p_phrase_lower, " ", m_start - 2)
                    If new_m_start = 0 Then new_m_start = 1
                    x = Mid(parsed_phrase, new_m_start, m_start - new_m_start)
                    x = Trim(x)
                    x = x.ToLower
                Else
                    x = "the"
                End If

                ' A determiner or command word before the name means the name stands on its own;
                ' any other word may be a location that Qualify_The_Match must account for.
                Select Case x
                    Case "the", "my", "our", "his", "her", "their", "your", "its", "of", "for", "on", "off", "cancel", "turn", "shut", "lock", _
                    "unlock", "open", "close", "set", "cet", "dim", "bright", "brighten", "increase", "decrease", "raise", "lower", "change" 'e.g. turn on the desk lamp
                        ' Location phrasing right after the name ("in the", "in", "on the") forces
                        ' a location check even when only one device matched.
                        Dim multi_words(2) As String 'This section prepares for multiple matched names

                        multi_words(0) = new_name.Name & " in the "
                        multi_words(2) = new_name.Name & " on the "
                        multi_words(1) = new_name.Name & " in "
                        i = 0

                        Do
                            If p_phrase_lower.Contains(multi_words(i)) Then
                                found_indirect = True
                                Exit Do
                            End If
                            i += 1
                        Loop Until i > 2
                        If found_indirect Then
                            ' This call and the next one get the lowercased phrase; the third
                            ' call gets the phrase as given.
                            match_found = Qualify_The_Match(devices, p_phrase_lower, new_name)
                            If match_found = False Then sro.ResponseType = eResponseType.DEVICE_NOT_FOUND
                        Else
                            ' On a tie with no location phrasing, a failed qualification leaves
                            ' the earlier MULTIPLE_DEVICE_NAMES response in place.
                            If new_name.DeviceCount > 1 Then
                                match_found = Qualify_The_Match(devices, p_phrase_lower, new_name)
                            Else
                                match_found = True
                            End If
                        End If
                    Case Else
                        ' Qualify_The_Match resets DeviceCount to 0 and compares only against bare
                        ' device names. A unique match found through a location combination or
                        ' voice command (combo other than 4) is therefore kept at count 1 even
                        ' when qualification finds nothing.
                        Dim prior_count As Integer = new_name.DeviceCount
                        Qualify_The_Match(devices, parsed_phrase, new_name)
                        If new_name.DeviceCount = 0 AndAlso prior_count = 1 AndAlso new_name.ComboIndex <> 4 Then new_name.DeviceCount = 1
                        If new_name.DeviceCount = 1 Then
                            match_found = True
                        Else
                            If new_name.DeviceCount > 1 Then
                                match_found = False
                                sro.ResponseType = eResponseType.MULTIPLE_DEVICE_NAMES
                            Else
                                match_found = False
                                sro.ResponseType = eResponseType.DEVICE_NOT_FOUND
                            End If
                        End If
                End Select
            End If
            ' new_name.Name may have been widened by Qualify_The_Match to include location words,
            ' so the whole location phrase becomes the DVREF token.
            If match_found Then
                sro.ResponseType = eResponseType.DEVICE_TRIGGER_SUCCESS
                match = True
                ' The replacement ignores case and replaces every occurrence of the stored name.
                parsed_phrase = Regex.Replace(parsed_phrase, Regex.Escape(new_name.Name), "DVREF:" & new_name.Ref.ToString, RegexOptions.IgnoreCase)
                If new_name.Command <> "" Then
                    parsed_phrase &= " " & new_name.Command 'adds "on" or "off" at the end of ""the desk lamp" if preceded by "turn"
                End If
            End If
        Else
            sro.ResponseType = eResponseType.DEVICE_NOT_FOUND
        End If
    End Sub
    ''' <summary>
    ''' Takes a match on a bare name and looks for devices with that name whose location wording
    ''' appears in the phrase. The longest such phrase found becomes MatchedDevice.Name, and its ref
    ''' and DeviceCount (1, or more on exact ties) are updated. Returns True only if a longer phrase
    ''' was adopted.
    ''' </summary>
    Private Function Qualify_The_Match(ByVal devices As SortedList, ByVal parsed_phrase As String, ByRef MatchedDevice As DeviceMatch) As Boolean
        Dim i As Integer
        Dim nam As String = ""
        Dim phrases(27) As String
        Dim match_found As Boolean
        Dim device1 As DeviceNames
        Dim dnames As DictionaryEntry
        Dim loc1 As String = ""
        Dim loc2 As String = ""
        Dim j As Integer = 0
        Dim real_name As String = MatchedDevice.Name.ToLower


        ' Spaces are removed on both sides, so "desk lamp" and "desklamp" count as the same device
        ' name.
        real_name = real_name.Replace(" ", "")
        MatchedDevice.DeviceCount = 0
        ' Pass 0 uses the locations as stored. Passes 1 to 3 retry with spaces removed from
        ' location1, location2, or both, and only for devices whose location has a space. Passes
        ' stop after the first pass that adopts a phrase.
        Do
            For Each dnames In devices
                device1 = CType(dnames.Value, DeviceNames)
                nam = device1.full_name_lowercase
                nam = nam.Replace(" ", "")
                If real_name = nam Then
                    Select Case j
                        Case 0
                            loc1 = device1.location1
                            loc2 = device1.location2
                        Case 1
                            If device1.location1.Contains(" ") Then
                                loc1 = device1.location1.Replace(" ", "")
                                loc2 = device1.location2
                            Else
                                Continue For
                            End If
                        Case 2
                            If device1.location2.Contains(" ") Then
                                loc1 = device1.location1
                                loc2 = device1.location2.Replace(" ", "")
                            Else
                                Continue For
                            End If
                        Case 3
                            If device1.location1.Contains(" ") And device1.location2.Contains(" ") Then
                                loc1 = device1.location1.Replace(" ", "")
                                loc2 = device1.location2.Replace(" ", "")
                            Else
                                Continue For
                            End If
                    End Select
                    loc1 = loc1.Trim
                    loc2 = loc2.Trim
                    ' The 28 templates are the name with one or both locations in various orders.
                    ' Templates 10 to 25 put "on" or "off" between name and location, so "turn off
                    ' lamp in the bedroom" style wording is also caught.
                    phrases(0) = (loc1 & " " & loc2 & " " & device1.full_name_lowercase).ToLower
                    phrases(1) = (loc2 & " " & loc1 & " " & device1.full_name_lowercase).ToLower
                    phrases(2) = (device1.full_name_lowercase & " in the " & loc2 & " " & loc1).ToLower
                    phrases(3) = (loc1 & " " & device1.full_name_lowercase).ToLower
                    phrases(4) = (device1.full_name_lowercase & " in the " & loc1).ToLower
                    phrases(5) = (device1.full_name_lowercase & " in " & loc1).ToLower
                    phrases(6) = (device1.location2 & " " & device1.full_name_lowercase).ToLower
                    phrases(7) = (device1.full_name_lowercase & " on the " & loc2).ToLower
                    phrases(8) = (device1.full_name_lowercase & " in the " & loc1 & " on the " & loc2).ToLower
                    phrases(9) = (device1.full_name_lowercase & " in " & loc1 & " on the " & loc2).ToLower
                    'turn off bedroom lamps
                    phrases(10) = (device1.full_name_lowercase & " on in the " & loc2 & " " & loc1).ToLower
                    phrases(11) = (device1.full_name_lowercase & " off in the " & loc2 & " " & loc1).ToLower
                    phrases(12) = (device1.full_name_lowercase & " on in the " & loc1).ToLower
                    phrases(13) = (device1.full_name_lowercase & " off in the " & loc1).ToLower
                    phrases(14) = (device1.full_name_lowercase & " on in " & loc1).ToLower
                    phrases(15) = (device1.full_name_lowercase & " off in " & loc1).ToLower
                    phrases(16) = (device1.full_name_lowercase & " on on the " & loc2).ToLower
                    phrases(17) = (device1.full_name_lowercase & " off on the " & loc2).ToLower
                    phrases(18) = (device1.full_name_lowercase & " on in the " & loc1 & " on the " & loc2).ToLower
                    phrases(19) = (device1.full_name_lowercase & " off in the " & loc1 & " on the " & loc2).ToLower
                    phrases(20) = (device1.full_name_lowercase & " on in " & loc1 & " on the " & loc2).ToLower
                    phrases(21) = (device1.full_name_lowercase & " off in " & loc1 & " on the " & loc2).ToLower
                    phrases(22) = (device1.full_name_lowercase & " on on the " & loc1).ToLower
                    phrases(23) = (device1.full_name_lowercase & " off on the " & loc1).ToLower
                    'turn off bedroom lamps case 2
                    phrases(24) = (loc1 & " " & device1.full_name_lowercase & " on on the " & loc2).ToLower
                    phrases(25) = (loc1 & " " & device1.full_name_lowercase & " off on the " & loc2).ToLower
                    phrases(26) = (loc1 & " " & device1.full_name_lowercase & " on the " & loc2).ToLower
                    phrases(27) = (loc1 & " " & device1.full_name_lowercase & " in the " & loc2).ToLower
                    For i = 0 To phrases.GetUpperBound(0)

                        ' For example, with name "lamp" and loc1 "bedroom", the phrase "turn off
                        ' lamp in the bedroom" contains template 4, "lamp in the bedroom", which
                        ' is longer than "lamp" and is adopted.
                        If parsed_phrase.Contains(phrases(i)) Then
                            ' The same phrase from another device counts as a further candidate
                            ' rather than replacing the current one.
                            If phrases(i) = MatchedDevice.Name Then
                                MatchedDevice.DeviceCount += 1
                            Else
                                If phrases(i).Length > MatchedDevice.Name.Length Then
                                    MatchedDevice.Name = phrases(i)
                                    ' Even template indexes in 10 to 24 mean "on" and odd ones in
                                    ' 11 to 25 mean "off"; any other template leaves Command as it
                                    ' was.
                                    Select Case i
                                        Case 10, 12, 14, 16, 18, 20, 22, 24
                                            MatchedDevice.Command = "on"
                                        Case 11, 13, 15, 17, 19, 21, 23, 25
                                            MatchedDevice.Command = "off"
                                    End Select

                                    MatchedDevice.Ref = device1.ref
                                    match_found = True
                                    MatchedDevice.DeviceCount = 1
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            j += 1
        Loop Until match_found Or j > 3
        Return match_found
    End Function

    '*******************************************************
    Private Function CheckVRMatchForEvent(ByRef phrase As String) As Integer
        ' Scans every event's voice recognition triggers and returns 92005 at the first one whose
        ' lowercased command MatchedVRPhrase accepts for this phrase. If none match, or there are
        ' no events, it returns 0 (Nothing as an Integer).
        Dim evl As Scheduler.Classes.EventClass
        Dim events As List(Of Scheduler.Classes.EventClass) = _
            Scheduler.Global_Vars2.EventManager.GetEvents("All Groups", "All Types")

        If Not events Is Nothing Then
            For Each evl In events
                If evl Is Nothing Then Continue For
                Dim triggers As List(Of Scheduler.Classes.EvTrig_BASE) = evl.Triggers.GetAllOf(Scheduler.Classes.TRIGGER_TYPE.vr)
                If Not (triggers Is Nothing) Then
                    If triggers.Count > 0 Then
                        For Each vtr As Scheduler.Classes.EvTrig_VOICE_REC In triggers
                            If (vtr.TriggerType = Scheduler.Classes.TRIGGER_TYPE.vr) AndAlso (Not vtr.VoiceCommand Is Nothing) Then
                                If VR_Utilities.MatchedVRPhrase(vtr.VoiceCommand.ToLower, phrase, evl.evRef) Then
                                    Return 92005
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Lists the devices the given user may reach, keyed "K" plus the device ref. Only
    ''' voice-controlled devices are included unless Get_All is set. A null enumeration gives an
    ''' empty list.
    ''' </summary>
    Private Function BuildDeviceList(ByVal quser As String, Optional ByVal Get_All As Boolean = False) As SortedList
        Dim ry As New SortedList
        Dim f As Scheduler.Classes.clsDeviceEnumeration = Scheduler.Global_Utils.DV_Request(Scheduler.Classes.DeviceList_Request.AllDevices, "")

        If f Is Nothing Then Return ry

        While Not f.Finished
            Dim devc As Scheduler.Classes.DeviceClass = f.GetNext
            If devc Is Nothing Then Continue While
            ' Wrapping the access list in commas makes each entry match whole: for access
            ' "admin,guest" and user "guest", ",admin,guest," contains ",guest,". Devices allowing
            ' neither "Any" nor this user are skipped.
            If InStr("," & devc.HSUserAccess & ",", ",Any,") = 0 AndAlso InStr("," & devc.HSUserAccess & ",", "," & quser & ",") = 0 Then Continue While

            If devc.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.VOICE_CONTROLED) Or Get_All Then
                Dim d_name As New DeviceNames

                ' bLocationFirst sets only the order of the two locations in both_locations and in
                ' the combined name used by combo 0.
                If bLocationFirst Then
                    d_name.both_locations = (devc.HSLocation & " " & devc.HSLocation2).ToLower
                    d_name.full_name_l1_l2_lowercase = (devc.HSLocation & " " & devc.HSLocation2 & " " & devc.HSName).ToLower
                Else
                    d_name.both_locations = (devc.HSLocation2 & " " & devc.HSLocation).ToLower
                    d_name.full_name_l1_l2_lowercase = (devc.HSLocation2 & " " & devc.HSLocation & " " & devc.HSName).ToLower
                End If
                d_name.location1 = devc.HSLocation.ToLower
                d_name.location2 = devc.HSLocation2.ToLower

                d_name.full_name_l1_lowercase = (devc.HSLocation & " " & devc.HSName).ToLower
                d_name.full_name_l2_lowercase = (devc.HSLocation2 & " " & devc.HSName).ToLower
                d_name.full_name_lowercase = devc.HSName.ToLower
                d_name.voice_command = devc.HSVoiceCommand.ToLower
                d_name.ref = devc.HSRef

                ' SortedList.Add throws on a duplicate key. Keys sort as strings, so "K10" comes
                ' before "K2", which is the order ReplaceDeviceNames walks when breaking ties.
                ry.Add("K" & devc.HSRef.ToString, d_name)
            End If
        End While
        Return ry
    End Function


    '---------------------------------------------------------------------------------------
    Public Function Recognize(byref raw_phrase As String, byref parsed_phrase As String, byref id As Integer, byref host As String) As String
        Dim info As RecognitionInfo
		
		' Null ByRef arguments are replaced with "" for the caller as well, so logging and later
		' string work never see Nothing.
		If (raw_phrase Is Nothing) Then
			raw_phrase = ""
		End If
		
		If (parsed_phrase Is Nothing) Then
			parsed_phrase = ""
		End If
		
		If (host Is Nothing) Then
			host = ""
		End If
		
		info = New RecognitionInfo
		
        Console.WriteLine(parsed_phrase & " ID=" & id.ToString)

        Global_Utils.fDEBUG_VR("Recognize(Enqueue): RAW=" & raw_phrase & ", Cooked=" & parsed_phrase & ", ID=" & id.ToString & ", Host=" & host)

        info.Raw_Phrase = raw_phrase
        info.Parsed_Phrase = parsed_phrase
        info.Phrase_ID = id
        info.Host = host


        ' Only the "json:" host is recognized on the calling thread; all other hosts return "" at
        ' once, and the result comes later from the worker.
        If host = "json:" Then
            'just recognize here if its the json mic
            Recognize_Microphone(info)
        Else
            ' The item is queued before the signal is set, so the worker finds it when it wakes.
            RecognitionQueue.Enqueue(info)
            MREV_Rec.Set()
        End If
        Return ""
    End Function


    'The recognize process loop
    Private Sub RecognitionProc()
        Dim info As RecognitionInfo

        Try

            Do
                ' Wait for the signal from Event to process
                MREV_Rec.WaitOne()

                ' Each wake takes at most one item from the queue.
                If RecognitionQueue.Count > 0 Then
                    info = Nothing
                    info = RecognitionQueue.Dequeue
                    If Not info Is Nothing Then
                        ' Errors from a single request are logged and the loop goes on; a thread
                        ' abort is not caught here and ends the loop.
                        Try
                            Recognize_Microphone(info)
                        Catch exItem As Exception When Not TypeOf exItem Is System.Threading.ThreadAbortException
                            WriteMon("Warning", "In Recognition thread: " & exItem.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        End Try
                    End If
                End If
            Loop

        Catch ex As System.Threading.ThreadAbortException When Thread.CurrentThread.Name.EndsWith("_Recognition LOCAL") = False
            ' The filter logs a plain stop for threads whose name does not end in "_Recognition
            ' LOCAL". An abort on such a thread falls to the general handler below and is logged
            ' as a warning; .NET raises a ThreadAbortException again after either handler.
            WriteMon("ASR", "Speaker Client speech recognition stopped", "", 0, "HomeSeer", 0, True, 0, 0)

        Catch ex As Exception                                                  '  Else the error
            ' An exception outside the processing of a single request ends the loop, so later
            ' queued requests are not processed by this thread.
            WriteMon("Warning", "In Recognition thread: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)

        End Try
    End Sub

End Class
End Namespace
