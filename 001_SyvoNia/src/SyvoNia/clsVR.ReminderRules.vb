' Builds the reminder part of a grammar XML string. BuildReminderRules reads
' Global_Vars2.gReminders and emits one label rule for each non-Nothing entry, plus a list rule
' that gathers them. It then emits four active top-level rules, 91000 to 91003. Each rule joins a
' time, relative-time, calendar-plus-time or weekday-plus-time pattern to one shared reminder
' phrase. The BASE_ helpers return these patterns as text, which is spliced inside each rule's P
' element.
Imports System.Data.SQLite
Imports System.Text
Namespace SyvoNia
Partial Public Class clsVR


    ''' <summary>
    ''' Output order matters: the label rules and RemindLabelList come first, then the four ID rules
    ''' that refer to them.
    ''' </summary>
    Function BuildReminderRules() As String
        Dim sb As New System.Text.StringBuilder
        Dim R As Global_Vars2.Reminder_People
        Dim i As Integer = 0
        Dim LabelCount As Integer = 0
        Dim xlabel As String = ""
        Dim foundWithLabel As Boolean = False
        Dim sbToThat As New System.Text.StringBuilder
        If (Global_Vars2.gReminders.Count > 0) Then
            sb.Append(vbCrLf + "<!-- Reminder Label Rules -->")
            sb.Append("" + vbCrLf)
            ' Example: with three entries where index 1 is Nothing, the loop writes RULERMLabel1
            ' with IND:0 and RULERMLabel2 with IND:2. Rule numbers follow LabelCount, while VALSTR
            ' keeps the original index i.
            For i = 0 To Global_Vars2.gReminders.Count - 1
                R = Global_Vars2.gReminders.GetByIndex(i)
                If Not (R Is Nothing) Then
                    ' This is set for any non-Nothing entry, even if its Label is empty.
                    foundWithLabel = True
                    LabelCount = LabelCount + 1
                    sb.Append("<RULE NAME=" + Chr(34) + "RULERMLabel" & LabelCount.ToString & Chr(34) + ">" + vbCrLf)
                    ' Escape turns characters such as < and & in the label into XML entities, so a
                    ' label containing them cannot break the grammar markup.
                    sb.Append("" & vbTab & "<P PROPNAME=" & Chr(34) & "TYPE_STRING" & Chr(34) & " VALSTR=" & Chr(34) & "IND:" & i.ToString & Chr(34) & ">" & System.Security.SecurityElement.Escape(R.Label) & "</P>" + vbCrLf)
                    sb.Append("</RULE>" + vbCrLf)
                End If
            Next
        End If
        If foundWithLabel = True Then
            sb.Append("<RULE NAME=" + Chr(34) + "RemindLabelList" + Chr(34) + ">" + vbCrLf)
            sb.Append("<L>" + vbCrLf)
            ' Counts from 1 to LabelCount so the references match exactly the RULERMLabel names
            ' written in the loop above.
            For i = 1 To LabelCount
                sb.Append("" & vbTab & VR_Utilities.RuleRef("RULERMLabel" & i.ToString) + vbCrLf)
            Next
            sb.Append("</L>" + vbCrLf)
            sb.Append("</RULE>" + vbCrLf)
        End If

        sb.Append(vbCrLf + "<!-- Reminders Base and Rules -->")
        sb.Append("" + vbCrLf)

        ' This phrase is built once and appended unchanged to all four ID rules, so any change
        ' here alters every one of them.
        sbToThat.Append("<P>" + vbCrLf)
        ' RemindLabelList is referenced only in this branch, because the list rule is written only
        ' when at least one label rule exists.
        If foundWithLabel = True Then
            sbToThat.Append("<L>")
            sbToThat.Append("<P>?create ?a +reminder for " & VR_Utilities.RuleRef("RemindLabelList") & " " & VR_Utilities.RuleRef("ToThatList") & " </P>")
            sbToThat.Append("<P>+remind " & VR_Utilities.RuleRef("RemindLabelList") & VR_Utilities.RuleRef("ToThatList") & " </P>")
            sbToThat.Append("<P>+reminder " & VR_Utilities.RuleRef("ToThatList") & " </P>")
            sbToThat.Append("<P>+remind me " & VR_Utilities.RuleRef("ToThatList") & " </P>")
            sbToThat.Append("</L>  " + vbCrLf)
        Else
            ' Without labels, only the bare "reminder" or "remind me" forms are accepted before
            ' ToThatList.
            sbToThat.Append("<L><P>reminder</P><P>remind me</P></L> " & VR_Utilities.RuleRef("ToThatList") + vbCrLf)
        End If
        sbToThat.Append("<DICTATION MAX=" + Chr(34) + "20" + Chr(34) + "/>" + vbCrLf) 'Take all remaining text and add to reminder.
        sbToThat.Append("</P>" + vbCrLf)

        '91000 base
        sb.Append("<RULE ID=" + Chr(34) + CStr(91000) + Chr(34) + " TOPLEVEL=" + Chr(34) + "ACTIVE" + Chr(34) + ">" + vbCrLf)
        sb.Append("<P>" + vbCrLf)
        'Time Rules
        sb.Append(BASE_TimeRule())
        ' The time pattern comes before the reminder phrase, so the time part is spoken first in
        ' the utterance.
        sb.Append(sbToThat.ToString)
        sb.Append("</P>" + vbCrLf)
        sb.Append("</RULE>" + vbCrLf)

        '91001 base
        sb.Append("<RULE ID=" + Chr(34) + CStr(91001) + Chr(34) + " TOPLEVEL=" + Chr(34) + "ACTIVE" + Chr(34) + ">" + vbCrLf)
        sb.Append("<P>" + vbCrLf)
        'Time In rules
        sb.Append(BASE_TimeInRule())
        sb.Append(sbToThat.ToString)
        sb.Append("</P>" + vbCrLf)
        sb.Append("</RULE>" + vbCrLf)

        '91002 base
        sb.Append("<RULE ID=" + Chr(34) + CStr(91002) + Chr(34) + " TOPLEVEL=" + Chr(34) + "ACTIVE" + Chr(34) + ">" + vbCrLf)
        sb.Append("<P>" + vbCrLf)
        'Calendar Rules
        sb.Append(BASE_CalendarRule())
        'Time Rules
        sb.Append(BASE_TimeRule())
        ' In 91002 the calendar part is placed before the time part, inside the same P element.
        sb.Append(sbToThat.ToString)
        sb.Append("</P>" + vbCrLf)
        sb.Append("</RULE>" + vbCrLf)

        '91003 base
        sb.Append("<RULE ID=" + Chr(34) + CStr(91003) + Chr(34) + " TOPLEVEL=" + Chr(34) + "ACTIVE" + Chr(34) + ">" + vbCrLf)
        sb.Append("<P>" + vbCrLf)
        'DOW Rules
        sb.Append(BASE_DOWRule())
        'Time Rules
        sb.Append(BASE_TimeRule())
        sb.Append(sbToThat.ToString)
        sb.Append("</P>" + vbCrLf)
        sb.Append("</RULE>" + vbCrLf)


        Return sb.ToString
    End Function

    ''' <summary>
    ''' Minutes sit inside two nested OPT elements and can be left out, but the hour and the
    ''' AMPMNames reference are always part of the pattern.
    ''' </summary>
    Function BASE_TimeRule() As String
        Dim s As String = ""
        s = " at " & VR_Utilities.RuleRef("HourNames") & " " + vbCrLf
        s = s & "<OPT><OPT MAX=" + Chr(34) + "4" + Chr(34) + "> " & VR_Utilities.RuleRef("MinuteNames") & "</OPT> </OPT> " + vbCrLf
        s = s & VR_Utilities.RuleRef("AMPMNames") & " " + vbCrLf
        Return s
    End Function

    Function BASE_TimeInRule() As String
        ' Only the Num190List part is optional; "in" and TimePeriodList are always present.
        Return "in <OPT MAX=" + Chr(34) + "4" + Chr(34) + "> " & VR_Utilities.RuleRef("Num190List") & "</OPT> " & VR_Utilities.RuleRef("TimePeriodList")
    End Function
    Function BASE_TimeForRule(ForOption As Boolean) As String
        Dim s As String = ""
        ' When True, the whole "for" phrase is wrapped in OPT; when False, "for" and the time
        ' period are required.
        If ForOption = True Then
            s = " <OPT>for <OPT MAX=" + Chr(34) + "4" + Chr(34) + "> " & VR_Utilities.RuleRef("Num190List") & "</OPT>" & VR_Utilities.RuleRef("TimePeriodList") & " </OPT>" + vbCrLf
        Else
            s = " for <OPT MAX=" + Chr(34) + "4" + Chr(34) + "> " & VR_Utilities.RuleRef("Num190List") & "</OPT>" & VR_Utilities.RuleRef("TimePeriodList") & " " + vbCrLf
        End If
        Return s
    End Function

    Function BASE_DOWRule() As String
        Dim s As String = ""
        ' "next" is optional within an optional weekday phrase, so the whole fragment can be left
        ' out.
        s = " <OPT><OPT>next </OPT>" & VR_Utilities.RuleRef("DaysOfWeekList") & " </OPT> " + vbCrLf
        Return s
    End Function

    Function BASE_CalendarRule() As String
        Dim s As String = ""
        ' Matches a month name, an optional "the", then a MonthNumber reference.
        s = "" & VR_Utilities.RuleRef("MonthName") & " <OPT>the</OPT> " & VR_Utilities.RuleRef("MonthNumber") & vbCrLf
        Return s
    End Function

End Class
End Namespace
