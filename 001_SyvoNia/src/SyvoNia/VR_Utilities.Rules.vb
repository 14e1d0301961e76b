' Converts typed voice-command phrases into XML speech-grammar rule text, and routes recognized
' commands to events. ConvertVcmdToRule is the entry point: it normalizes the phrase with
' CleanText, replaces each parenthesized group with a placeholder returned by MakeList, then
' rewrites each word and wraps the result in a top-level rule. MakeList appends list definitions
' to the caller's mGrammarRuleNames string and number-bearing alternatives to the mGrammarRules
' builder, naming them from the module counters mLastListNum and mLastListRuleNum. MakeTopRule,
' MakeRule and RuleRef format standalone rule pieces. The voice-command routines either queue
' events whose name matches the command or announce removal of delayed actions for a device.
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
Partial Module VR_Utilities

    ''' <summary>
    ''' Returns an empty string for an empty phrase or an unclosed "(", otherwise a rule whose ID is
    ''' index; a group such as "turn (on|off) lamp" ends up as "turn ~lisths&lt;n&gt;! lamp", with n
    ''' taken from mLastListNum, before word processing.
    ''' </summary>
    Friend Function ConvertVcmdToRule(ByRef vcmd As String, ByRef index As Integer, ByRef mGrammarRules As Text.StringBuilder, ByRef mGrammarRuleNames As String) As String
        Dim txt As String = ""
        Dim pl, pc As Integer
        Dim num As Short
        Dim tlist As String = ""
        Dim inside_idx, outside_idx, closing_paren_inside_idx As Integer
        Dim newcmd As String = ""
        Dim parts() As String
        Dim parts_list As String = ""
        Dim NewRuleName As String = ""

        ConvertVcmdToRule = ""
        If (vcmd = "") Then Exit Function
        txt = vcmd
        txt = StripVBCRLF(txt)
        ' CleanText runs before the paren scan because it turns "{" and "}" into "(" and ")" and
        ' collapses "||", so braces also become list groups.
        txt = CleanText(txt)

        ' Remove all high numbers
        For pc = 1 To Len(txt)
            num = Asc(Mid(txt, pc, 1))
            ' Clearing bit 7 folds every high character other than a letter into the 0-127 range,
            ' so character 233 is kept as it is.
            If (num And 128) <> 0 AndAlso Not Char.IsLetter(Mid(txt, pc, 1), 0) Then
                num = num And (Not 128)
                Mid(txt, pc, 1) = Chr(num)
            End If
        Next pc
        ' Padding these marks with spaces makes the later Split on spaces return them as separate
        ' tokens, so "off)" becomes "off )".
        txt = txt.Replace("|", " | ")
        txt = txt.Replace(")", " )")
        txt = txt.Replace("]", " ]")
        ' A phrase without any "(" takes the skiplists path, which builds the rule without list
        ' handling.
        pl = InStr(1, txt, "(", CompareMethod.Binary)
        If (pl = 0) Then
            GoTo skiplists
        End If
ContinueLoop:
        closing_paren_inside_idx = pl
DoAnother:
        ' make sure no paren sets inside our set
        inside_idx = InStr(closing_paren_inside_idx + 1, txt, ")", CompareMethod.Binary)
        outside_idx = InStr(closing_paren_inside_idx + 1, txt, "(", CompareMethod.Binary)
        If (outside_idx < inside_idx And outside_idx > closing_paren_inside_idx) Then
            closing_paren_inside_idx = inside_idx + 1
            If inside_idx <> 0 Then GoTo DoAnother
        End If
        ' List rules already appended to the buffers for earlier groups stay there even though
        ' this call returns "".
        If (inside_idx = 0) Then
            WriteMon("Error", "Voice command is missing closing parens "")"":" & vbCrLf & vcmd, "", 0, "HomeSeer", 0, True, 0, 0)
            ConvertVcmdToRule = ""
            Exit Function
        End If
        ' The whole group, parens included, is handed to MakeList; because the returned
        ' placeholder holds no "(", searching again from pl finds the next group.
        tlist = MakeList((Mid(txt, pl, inside_idx - pl + 1)), NewRuleName, mGrammarRules, mGrammarRuleNames)
        txt = Mid(txt, 1, pl - 1) & tlist & Mid(txt, inside_idx + 1)
        pl = InStr(pl, txt, "(", CompareMethod.Binary)
        If pl <> 0 Then GoTo ContinueLoop

        ' Tokens whose first character is a digit go to ConvertNumber; others get "*" and "+"
        ' rewritten as "[0$]" and "[1$]" and pass through FixOpt. Empty tokens from doubled spaces
        ' still add a space to parts_list.
        parts = txt.Split(" ")
        parts_list = ""
        For pc = 0 To UBound(parts)
            If IsNumeric(Mid(parts(pc), 1, 1)) Then
                parts(pc) = ConvertNumber(parts(pc))
            Else
                parts(pc) = FixRepeat(parts(pc), "*", "[0$]")
                parts(pc) = FixRepeat(parts(pc), "+", "[1$]")
                parts(pc) = FixOpt(parts(pc))
            End If
            parts_list = parts_list & " " & parts(pc)
        Next pc
        txt = parts_list.Trim
        txt = FixOpt(txt)
        txt = FixLists(txt)

        newcmd = vbCrLf & "<RULE ID=""" & index.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf
        newcmd = newcmd & "<P>" & txt & "</P>" & vbCrLf
        newcmd = newcmd & "</RULE>" & vbCrLf
        GoTo done

' With no "(" present, every ")" and "]" is dropped before word processing, and FixLists is not
' applied on this path.
skiplists:
        txt = txt.Replace(")", "")
        txt = txt.Replace("]", "")
        parts = txt.Split(" ")
        parts_list = ""
        For pc = 0 To UBound(parts)
            If IsNumeric(Mid(parts(pc), 1, 1)) Then
                parts(pc) = ConvertNumber(parts(pc))
            Else
                parts(pc) = FixRepeat(parts(pc), "*", "[0$]")
                parts(pc) = FixRepeat(parts(pc), "+", "[1$]")
                parts(pc) = FixOpt(parts(pc))
            End If
            parts_list = parts_list & " " & parts(pc)
        Next pc
        txt = parts_list.Trim
        txt = FixOpt(txt)
        txt = "<P>" & txt & "</P>" & vbCrLf

        newcmd = vbCrLf & "<RULE ID=""" & index.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf
        newcmd = newcmd & txt & vbCrLf
        newcmd = newcmd & "</RULE>" & vbCrLf

done:
        ConvertVcmdToRule = newcmd

    End Function

    ''' <summary>
    ''' Wraps sCommand in an active top-level rule with the given ID, indenting each of its lines
    ''' with a tab; null or blank input yields "".
    ''' </summary>
    Friend Function MakeTopRule(ByRef ID As Integer, ByRef sCommand As String) As String
        If (sCommand Is Nothing) Then Return ""
        If (sCommand.Trim = "") Then Return ""
        Dim rule As New Text.StringBuilder

        rule.Append(vbCrLf & "<RULE ID=""" & ID.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf & vbTab)
        rule.Append(sCommand.Replace(vbCrLf, vbCrLf & vbTab))
        rule.Append("</RULE>" & vbCrLf)
        Return rule.ToString
    End Function

    ''' <summary>
    ''' Flattens one parenthesized group into a list rule. For "(on | off )" the text becomes "on |
    ''' off)", splits on "|" into "on " and " off)", and yields the entries "&lt;P&gt;on&lt;/P&gt;"
    ''' and "&lt;P&gt;off&lt;/P&gt;".
    ''' </summary>
    Friend Function MakeList(ByVal cmd As String, ByRef ListName As String, ByRef mGrammarRules As Text.StringBuilder, ByRef mGrammarRuleNames As String) As String
        Dim i As Integer
        Dim t As String
        Dim st As New Text.StringBuilder
        Dim name As String = ""
        Dim p As Short
        Dim rule As Boolean
        Dim parts() As String
        Dim n As Short

        ' Runtime errors here are not raised to ConvertVcmdToRule; execution continues with the
        ' next statement.
        On Error Resume Next

        ' Each call takes the current counter value for its name and advances the counter;
        ' ListName receives the bare name without the "~" and "!" decoration.
        name = "lisths" & mLastListNum.ToString
        mLastListNum += 1
        ListName = name


        i = 0
        ' Inner parens are turned into spaces, which flattens nested groups into one list, and a
        ' single ")" is appended as an end marker.
        cmd = (cmd.Replace("("c, " "c))
        cmd = cmd.Trim
        cmd = cmd.Replace(")", " ")
        cmd = cmd.Trim & ")"
        Dim names() As String = cmd.Split("|"c)
        Do While (i <= UBound(names))
            t = names(i)
            ' An empty alternative is skipped; a lone ")" means the group ended with "|", so
            ' nothing after it is read.
            If t = "" Then GoTo nexti
            If t = ")" Then Exit Do
            ' Only the appended end marker can still be present, so this trims it from the last
            ' alternative.
            p = InStr(1, t, ")", CompareMethod.Binary)
            If p <> 0 Then t = Mid(t, 1, p - 1)

            parts = t.Split(" "c)
            t = ""
            rule = False
            For n = 0 To UBound(parts)
                ' Any word starting with a digit marks the whole alternative for its own sub-rule,
                ' after conversion by ConvertNumber.
                If IsNumeric(Mid(parts(n), 1, 1)) Then
                    parts(n) = ConvertNumber(parts(n))
                    rule = True
                Else
                    parts(n) = FixRepeat(parts(n), "*", "[0$]")
                    parts(n) = FixRepeat(parts(n), "+", "[1$]")
                End If
                t = t & parts(n) & " "
            Next n
            t = t.Trim
            t = "<P>" & t & "</P>"

            ' An alternative containing a number becomes a RULELST<n> rule in mGrammarRules and is
            ' referenced from the list; all other alternatives are written inline.
            If (rule = True) Then
                st.Append("<RULEREF NAME=""RULELST" & mLastListRuleNum.ToString & """/>" & vbCrLf)
                mGrammarRules.Append("<RULE NAME=""RULELST" & mLastListRuleNum.ToString & """>" & vbCrLf & t & "</RULE>" & vbCrLf & vbCrLf)
                mLastListRuleNum += 1
            Else
                st.Append(t & vbCrLf)
            End If

nexti:
            i += 1
        Loop

        ' The list definition is appended to mGrammarRuleNames as a named rule holding an <L> of
        ' the collected entries.
        mGrammarRuleNames &= vbCrLf & "<RULE NAME=""" & name & """>" & vbCrLf
        mGrammarRuleNames &= "<L>" & vbCrLf
        mGrammarRuleNames &= st.ToString
        mGrammarRuleNames &= "</L>" & vbCrLf
        mGrammarRuleNames &= "</RULE>" & vbCrLf

        ' The caller receives the name framed as "~name!", and this token replaces the group in
        ' the phrase.
        name = ("~" & name & "!")

        st = Nothing

        MakeList = name

    End Function

    ''' <summary>
    ''' Builds a named rule that is not top-level; null or blank name or command yields "". When
    ''' Type_String is given, an outer &lt;P&gt;…&lt;/P&gt; around the command is unwrapped and
    ''' replaced by a &lt;P&gt; carrying a TYPE_STRING property with that value.
    ''' </summary>
    Friend Function MakeRule(ByRef sName As String, ByRef sCommand As String, Optional ByRef Type_String As String = "") As String
        If (sCommand Is Nothing) Then Return ""
        If (sCommand.Trim = "") Then Return ""
        If (sName Is Nothing) Then Return ""
        If (sName.Trim = "") Then Return ""

        If (Type_String Is Nothing) Then Type_String = ""
        Dim rule As New Text.StringBuilder
        Dim tstr As String

        If Type_String.Trim = "" Then
            tstr = sCommand
        Else
            tstr = sCommand.Replace(vbCrLf, "")
            tstr = tstr.Replace(vbTab, "")
            tstr = tstr.Trim.ToUpper
            ' The wrapper test ignores case, line breaks and tabs, but the inner text is cut from
            ' the original sCommand. For "<p>lights on</p>" the last "</P>" is at 12, giving
            ' "<p>lights on", and the text after the first "<P>" is "lights on".
            If (tstr.StartsWith("<P>") And tstr.EndsWith("</P>")) Then
                Dim i As Integer
                i = sCommand.ToUpper.LastIndexOf("</P>")
                tstr = sCommand.Substring(0, i)
                i = InStr(tstr.ToUpper, "<P>")
                tstr = Mid(tstr, i + 3)
            Else
                tstr = sCommand
            End If
            tstr = ("<P PROPNAME=""TYPE_STRING"" VALSTR=""" & Type_String & """>" & tstr & "</P>" & vbCrLf)
        End If

        rule.Append("<RULE NAME=""" & sName & """>" & vbCrLf & vbTab)
        rule.Append(tstr.Replace(vbCrLf, vbCrLf & vbTab))
        rule.Append("</RULE>" & vbCrLf)
        Return rule.ToString

    End Function

    ''' <summary>
    ''' Formats a reference to a named rule, treating null as "" and trimming the name.
    ''' </summary>
    Friend Function RuleRef(ByRef RuleName As String) As String
        If (RuleName Is Nothing) Then RuleName = ""
        Return "<RULEREF NAME=""" & RuleName.Trim & """/>"
    End Function

    ''' <summary>
    ''' Rewrites symbols as spoken words or spaces, removes "/" except where it belongs to a tag,
    ''' and spaces out all-capital words.
    ''' </summary>
    Friend Function CleanText(ByRef txt As String) As String
        Dim t As String = ""
        Dim i, p, j As Integer
        Dim nums() As String
        Dim ok As Boolean = False
        Dim dum As String = ""

        t = txt
        ' "+" becomes "plus" only when spaced; a "+" attached to a word survives as a repeat
        ' marker for FixRepeat.
        t = t.Replace(" + ", " plus ")
        t = t.Replace("&", " and ")
        t = t.Replace("#", " number ")
        t = t.Replace("@", " at ")
        t = t.Replace("-", " ")
        t = t.Replace("=", " equals ")
        t = t.Replace(":", " ")
        t = t.Replace("{", "(")
        t = t.Replace("}", ")")
        t = t.Replace("\", " ")
        t = t.Replace("%", "percent")
        t = t.Replace("||", "|")
        t = t.Replace("!", "")

        ' Only one leading and one trailing "/" are removed here.
        If t.Trim.StartsWith("/") Then
            i = t.IndexOf("/")
            t = t.Substring(0, i) & t.Substring(i + 1)
        End If

        If t.Trim.EndsWith("/") Then
            i = t.LastIndexOf("/")
            t = t.Substring(0, i) & t.Substring(i + 1)
        End If

        i = 1
        Try
            Do While 1
                i = InStr(i, t, "/", CompareMethod.Binary)
                If i <> 0 And i > 1 Then
                    ' A "/" is kept when it directly follows "<" or directly precedes ">", so
                    ' "</P>" and "/>" stay intact; every other "/" becomes a space.
                    If Mid(t, i - 1, 1) <> "<" And Mid(t, i + 1, 1) <> ">" Then Mid(t, i, 1) = " "
                Else
                    Exit Do
                End If
                i += 1
            Loop
        Catch ex As Exception

        End Try

        t = t.Replace("  ", " ")

        Try
            'Make sure all acronyms are spelled out so that they are spoken letter by letter
            Dim change_text As Boolean = False
            nums = t.Split(" ")
            ok = True
            For i = 0 To UBound(nums)
                If nums(i) Is Nothing Then nums(i) = ""
                If nums(i).Trim <> "" Then
                    ok = True
                    For j = 1 To Len(nums(i))
                        p = Asc(Mid(nums(i), j, 1))
                        If p < 65 Or p > 90 Then
                            'If we find anything other than an upper case letter, stop
                            ok = False
                            Exit For
                        End If
                    Next
                    ' "TV" becomes "T V"; single capitals such as "A" pass the test but come out
                    ' unchanged.
                    If ok Then
                        dum = ""
                        For j = 1 To Len(nums(i))
                            dum = dum & Mid(nums(i), j, 1) & " "
                        Next
                        nums(i) = dum.Trim
                        change_text = True
                    End If
                End If
            Next
            ' The text is rejoined only when a word changed, and the empty entries from repeated
            ' spaces keep the original spacing.
            If change_text Then t = String.Join(" ", nums)
        Catch ex As Exception

        End Try

        Return t
    End Function

#Region "Voice Commands"

    ''' <summary>
    ''' Collects every event whose name equals command, ignoring case, and then queues each one as a
    ''' voice trigger with the current time, host and voice_command.
    ''' </summary>
    Public Sub VoiceCommandEventSimple(ByVal command As String, ByVal host As String, ByVal voice_command As String)
        Dim e As EventClass = Nothing
        Dim eventsTriggered As New Collection
        Try
            Dim curEvents As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
            If curEvents IsNot Nothing AndAlso curEvents.Count > 0 Then
                For Each e In curEvents
                    Try
                        If e Is Nothing Then
                            Continue For
                        End If

                        If UCase(e.Name) = UCase(command) Then
                            eventsTriggered.Add(e)
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "In VoiceCommand: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    End Try
                Next
            End If

        Catch ex As Exception
            WriteMon("Error", "VoiceCommand error, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

        ' Queuing starts only after matching is done; events matched before an exception in the
        ' first loop are still queued, and a failure queuing one event is logged without stopping
        ' the rest.
        For Each e In eventsTriggered
            Try
                If e Is Nothing Then
                    Continue For
                End If
                Trigger.EventEnqueue(e, "Voice Trigger (" & e.Name & ")", Now, host, voice_command, True, False)
            Catch ex As Exception
                WriteMon("Error", "In VoiceCommand 2: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        Next
        eventsTriggered = Nothing
    End Sub


    Public Sub VoiceCommandEventCancel(ByVal mLastCommand As String, ByVal mLastCommandID As Integer, ByVal mLastDeviceVR As String, Optional ByVal host As String = "")
    End Sub

    ''' <summary>
    ''' Resolves the device named in the command and announces the removal of its delayed actions,
    ''' scanning only events in the "Delayed Voice Actions" group that are flagged as both device
    ''' and cancel.
    ''' </summary>
    Public Sub VoiceCommandDeviceCancel(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String, Optional ByVal host As String = "")

        Dim d As DeviceClass = Nothing
        Dim e As EventClass = Nothing
        Dim a As EvAct_BASE = Nothing
        Dim es As List(Of EventClass)
        Dim IsACancel As Boolean = False

        ' No device match means nothing is spoken and no events are scanned.
        d = VoiceCommandGetDevice(VCommand, id, phrase)
        If (d Is Nothing) Then Exit Sub
        Try
            With gSpeech
                .speakdev(100, "OK, removing delayed action events for " & DeviceName(d, False, False, False), True, host, True, True)
                es = EventManager.GetEvents("All Groups", "All Types")
                If es IsNot Nothing AndAlso es.Count > 0 Then
                    For Each e In es
                        If e Is Nothing Then Continue For
                        If (e.EvGroup.Group = "Delayed Voice Actions") Then
                            If e.MiscCheck(evMISC.isDevice) And e.MiscCheck(evMISC.isCancel) Then
                                For Each a In e.GetEventActions
                                    If a Is Nothing Then
                                        Continue For
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End With
        Catch ex As Exception
            WriteMon("Error", "VoiceCommandDeviceCancel error, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try

    End Sub
#End Region

End Module
End Namespace
