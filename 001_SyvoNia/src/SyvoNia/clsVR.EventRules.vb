Option Strict Off
Option Explicit On

Imports System.Text

Imports Scheduler
Imports HomeSeerAPI

Namespace SyvoNia
Partial Public Class clsVR

    ''' <summary>
    ''' Holds the small record types used by the phrase matchers and builds speech-grammar XML as
    ''' plain strings. CancelEvents and ReplaceEventNames keep their best candidate in DeviceMatch
    ''' and EventMatch, comparing word count first and name length second, and CancelEvents reads
    ''' its name variants from DeviceNames. BuildEventRules writes top-level rules whose IDs 92001
    ''' to 92005 and 93011 equal the codes those two matchers return. Each list builder writes one
    ''' named rule per value carrying a TYPE_STRING property, then one list rule that references
    ''' them all by name, so the item names and the list loop must stay in step. Only
    ''' RemoveAllVoiceCommands changes a field; the builders just return text.
    ''' </summary>
    Friend Class RecognitionInfo
        Public Raw_Phrase As String = ""
        Public Parsed_Phrase As String = ""
        Public Phrase_ID As Integer
        Public Host As String = ""

        Public DupeAfterFirst As Boolean = False
        Public SkipAnyTrigs As Boolean = False
    End Class

    ''' <summary>
    ''' Best event name found so far by ReplaceEventNames. Name has no initializer and stays Nothing
    ''' when no event matches; the caller's test Name &lt;&gt; "" still works because VB string
    ''' comparison treats Nothing as equal to an empty string.
    ''' </summary>
    Private Class EventMatch
        Public Name As String
        Public Ref As Integer
        ''' <summary>
        ''' Starts at 0, so the first match always has more words and fills Name before Name.Length
        ''' is ever read in a tie.
        ''' </summary>
        Public WordCount As Integer
        ''' <summary>
        ''' Starts at 1 and goes back to 1 whenever a better name replaces the current one; only
        ''' ties raise it, and any value above 1 is reported as multiple event names.
        ''' </summary>
        Public EventCount As Integer = 1
    End Class

    ''' <summary>
    ''' Best device name found so far by CancelEvents; as with EventMatch, Name stays Nothing until
    ''' the first match, and the WordCount of 0 makes that first match always win.
    ''' </summary>
    Private Class DeviceMatch
        Public Name As String
        ''' <summary>
        ''' Set by CancelEvents from the combo that matched: both locations for combos 0 and 1, only
        ''' location1 for 2, only location2 for 3, neither for 4.
        ''' </summary>
        Public Location1 As String
        Public Location2 As String
        Public Ref As Integer
        Public WordCount As Integer
        ''' <summary>
        ''' A value above 1 means several devices tied on word count, name length and combo index,
        ''' which leads to Qualify_The_Match or a multiple-names response.
        ''' </summary>
        Public DeviceCount As Integer = 1
        Public Command As String
        ''' <summary>
        ''' Which name variant (0 to 5) matched; when word count and length tie, CancelEvents
        ''' prefers the higher index.
        ''' </summary>
        Public ComboIndex As Integer
    End Class

    ''' <summary>
    ''' Name variants for one device as CancelEvents reads them from the BuildDeviceList result; the
    ''' four lowercase full-name fields are tried as combos 0, 2, 3 and 4.
    ''' </summary>
    Private Class DeviceNames
        Public full_name_l1_l2_lowercase As String = ""
        Public full_name_l1_lowercase As String = ""
        Public full_name_l2_lowercase As String = ""
        Public full_name_lowercase As String = ""
        Public location1 As String = ""
        Public location2 As String = ""
        Public both_locations As String = ""
        ''' <summary>
        ''' Has no initializer; when it is Nothing, VB compares it equal to "", so CancelEvents
        ''' falls back to the location combos instead of combo 5.
        ''' </summary>
        Public voice_command As String
        Public ref As Integer
    End Class

    ''' <summary>
    ''' Returns the rules as one string, empty when both gGotVREvents and gGotVREventsName are
    ''' False. ReplaceEventNames returns 92001 for a phrase starting "at", 92002 for "in", 92003 for
    ''' a month, 92004 for "next" or a weekday and 92005 otherwise, and CancelEvents returns 93011
    ''' after removing events, matching the IDs written here.
    ''' </summary>
    Public Function BuildEventRules() As String
        Dim sl As New System.Text.StringBuilder


        If gGotVREvents = True Then

            ' Rules 92001 to 92004 share one tail: a choice between an EventCommands reference and
            ' "run", an optional "the", the word "event" and an EventNames reference; only the
            ' leading time or date part differs.
            sl.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - AT TIME RULE -->" & vbCrLf)
            sl.Append("<RULE ID=""" & (92001).ToString() & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sl.Append("<P>" & vbCrLf)
            sl.Append(BASE_TimeRule())
            sl.Append(vbTab & "<L>" & vbCrLf)
            sl.Append(vbTab & "<P>" & VR_Utilities.RuleRef("EventCommands") & "</P>" & vbCrLf)
            sl.Append(vbTab & "<P>run ?the event " & VR_Utilities.RuleRef("EventNames") & "</P>" & vbCrLf)
            sl.Append(vbTab & "</L>" & vbCrLf)
            sl.Append("</P>" & vbCrLf)
            sl.Append("</RULE>" & vbCrLf)


            sl.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - IN TIME RULE -->" & vbCrLf)
            sl.Append("<RULE ID=""" & (92002).ToString() & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sl.Append("<P>" & vbCrLf)
            sl.Append(BASE_TimeInRule())
            sl.Append(vbTab & "<L>" & vbCrLf)
            sl.Append(vbTab & "<P>" & VR_Utilities.RuleRef("EventCommands") & "</P>" & vbCrLf)
            sl.Append(vbTab & "<P>run ?the event " & VR_Utilities.RuleRef("EventNames") & "</P>" & vbCrLf)
            sl.Append(vbTab & "</L>" & vbCrLf)
            sl.Append("</P>" & vbCrLf)
            sl.Append("</RULE>" & vbCrLf)

            sl.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - FUTURE DATE RULE -->" & vbCrLf)
            sl.Append("<RULE ID=""" & (92003).ToString() & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sl.Append("<P>" & vbCrLf)
            ' The calendar part is written before the time part, so the date is expected ahead of
            ' the time in the spoken phrase.
            sl.Append(BASE_CalendarRule())
            sl.Append(BASE_TimeRule())
            sl.Append(vbTab & "<L>" & vbCrLf)
            sl.Append(vbTab & "<P>" & VR_Utilities.RuleRef("EventCommands") & "</P>" & vbCrLf)
            sl.Append(vbTab & "<P>run ?the event " & VR_Utilities.RuleRef("EventNames") & "</P>" & vbCrLf)
            sl.Append(vbTab & "</L>" & vbCrLf)
            sl.Append("</P>" & vbCrLf)
            sl.Append("</RULE>" & vbCrLf)

            sl.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - DAY OF THE WEEK RULE -->" & vbCrLf)
            sl.Append("<RULE ID=""" & (92004).ToString() & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sl.Append("<P>" & vbCrLf)
            sl.Append(BASE_DOWRule())
            sl.Append(BASE_TimeRule())
            sl.Append(vbTab & "<L>" & vbCrLf)
            sl.Append(vbTab & "<P>" & VR_Utilities.RuleRef("EventCommands") & "</P>" & vbCrLf)
            sl.Append(vbTab & "<P>run ?the event " & VR_Utilities.RuleRef("EventNames") & "</P>" & vbCrLf)
            sl.Append(vbTab & "</L>" & vbCrLf)
            sl.Append("</P>" & vbCrLf)
            sl.Append("</RULE>" & vbCrLf)
        End If

        ' The plain run rule and the cancel-by-name rule depend on gGotVREventsName, so they can
        ' be emitted without the time-based rules.
        If gGotVREventsName = True Then


            sl.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - RUN EVENT RULE -->" & vbCrLf)
            sl.Append("<RULE ID=""" & (92005).ToString() & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sl.Append("<P>" & vbCrLf)
            sl.Append(vbTab & "<L>" & vbCrLf)
            sl.Append(vbTab & "<P>run ?the event " & VR_Utilities.RuleRef("EventNames") & "</P>" & vbCrLf)
            sl.Append(vbTab & "</L>" & vbCrLf)
            sl.Append("</P>" & vbCrLf)
            sl.Append("</RULE>" & vbCrLf)

            sl.Append(vbCrLf & "<!-- ALL EVENTS MARKED FOR VR - CANCEL FUTURE EVENT RULES -->" & vbCrLf)
            sl.Append("<RULE ID=""" & (93011).ToString() & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sl.Append("<P>" & vbCrLf)
            ' Every filler word is optional, so both "cancel event" plus a name and "cancel the
            ' delayed action for the event" plus a name fit this rule.
            sl.Append("cancel <OPT>the</OPT> <OPT>delayed</OPT> <OPT>action</OPT> <OPT>for</OPT> <OPT>the</OPT> event " & vbCrLf)
            sl.Append(VR_Utilities.RuleRef("EventNames") & " " & vbCrLf)
            sl.Append("</P>" & vbCrLf)
            sl.Append("</RULE>" & vbCrLf)

        End If

        If gGotVREvents = True Then

            ' Unlike 93011, this rule also makes "event" optional and ends in an EventCommands
            ' reference instead of EventNames.
            sl.Append("<RULE ID=""" & (93012).ToString() & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sl.Append("<P>" & vbCrLf)

            sl.Append("cancel <OPT>the</OPT> <OPT>delayed</OPT> <OPT>action</OPT> <OPT>for</OPT> <OPT>the</OPT> <OPT>event</OPT> " & vbCrLf)
            sl.Append(VR_Utilities.RuleRef("EventCommands") & " " & vbCrLf)

            sl.Append("</P>" & vbCrLf)
            sl.Append("</RULE>" & vbCrLf)
        End If
        Return sl.ToString
    End Function

    ''' <summary>
    ''' Writes the named location list rule from colLoc and two top-level rules that reference it,
    ''' with IDs RuleNo and RuleNo + 1, so the caller must leave both IDs free. Returns "" when
    ''' colLoc yields no list text.
    ''' </summary>
    Private Function BuildLocationsRule(ByRef colLoc As SortedList, ByRef RuleName As String, RuleNo As Integer) As String

        'This build function returns the script section for a given Rule; in this case the "LOCATION" rule
        'this rule is the list of all locations
        Dim oList As VR_Utilities.VRList
        Dim PreList As String
        Dim sl As New System.Text.StringBuilder
        PreList = PreListFromArray(colLoc)
        ' PreListFromArray returns "()" when every value is blank; that passes this test, so
        ' MakeListNew is then given an empty pair of parentheses.
        If Not PreList Is Nothing AndAlso PreList.Trim <> "" Then
            oList = VR_Utilities.MakeListNew(PreList.Trim, RuleName)
            sl.Append(vbCrLf & "<!-- LOCATION based ALL rules -->" & vbCrLf)
            ' The list rule definitions are written before the top-level rules that refer to
            ' RuleName.
            sl.Append(oList.Rule)
            sl.Append(oList.RuleList)

            sl.Append(vbCrLf)
            sl.Append("<RULE ID=""" & RuleNo.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sl.Append("<P>" & vbCrLf)
            ' First form puts on or off before the location, as in "turn off all garage lights",
            ' with "all" required.
            sl.Append("<L><P>turn</P><P>shut</P></L> <L><P>on</P><P>off</P></L> all " & vbCrLf)
            sl.Append(VR_Utilities.RuleRef(RuleName) & vbCrLf)
            sl.Append(" lights" & vbCrLf)
            sl.Append("</P>" & vbCrLf)
            sl.Append("</RULE>" & vbCrLf)

            sl.Append("<RULE ID=""" & (RuleNo + 1).ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            sl.Append("<P>" & vbCrLf)
            ' Second form puts on or off at the end and makes "all" and "the" optional, as in
            ' "shut the garage lights off".
            sl.Append("<L><P>turn</P><P>shut</P></L> <OPT>all</OPT> <OPT>the</OPT> " & vbCrLf)
            sl.Append(VR_Utilities.RuleRef(RuleName) & vbCrLf)
            sl.Append(" lights" & vbCrLf)
            sl.Append(" <L><P>on</P><P>off</P></L>" & vbCrLf)
            sl.Append("</P>" & vbCrLf)
            sl.Append("</RULE>" & vbCrLf)

        End If

        Return sl.ToString

    End Function


    ''' <summary>
    ''' Joins the SortedList values, in key order, into "(a|b|c)", skipping Nothing and blank
    ''' entries; a null or empty list gives "". Values "garage", " " and "office" give
    ''' "(garage|office)".
    ''' </summary>
    Private Function PreListFromArray(ByRef col As SortedList) As String

        If col Is Nothing Then Return ""
        If col.Count = 0 Then Return ""

        Dim s As New System.Text.StringBuilder
        Dim tmp As String = ""

        Dim i As Integer

        s.Append("(")
        For i = 0 To col.Count - 1

            tmp = CStr(col.GetByIndex(i))

            If tmp Is Nothing Then Continue For
            If tmp.Trim = "" Then Continue For

            ' A length of 1 means only "(" has been written so far, so the first kept value gets
            ' no separator before it.
            If s.Length = 1 Then
            Else
                s.Append("|")
            End If
            s.Append(tmp)

        Next
        s.Append(")")

        Return s.ToString

    End Function

    ''' <summary>
    ''' Writes one rule per day 1 to 31, each tagging its ordinal word with a TYPE_STRING value
    ''' "DAY:n", then a MonthNumber list rule referencing all 31; the loop bounds below must match
    ''' the rule names written above.
    ''' </summary>
    Private Function MonthNumberList() As String
        Dim sl As New System.Text.StringBuilder
        Dim i As Integer


        sl.Append("<RULE NAME=""RULEMNumb1"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:1"">first</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb2"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:2"">second</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb3"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:3"">third</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb4"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:4"">fourth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb5"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:5"">fifth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb6"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:6"">sixth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb7"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:7"">seventh</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb8"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:8"">eighth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb9"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:9"">ninth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb10"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:10"">tenth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb11"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:11"">eleventh</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb12"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:12"">twelth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb13"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:13"">thirteenth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb14"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:14"">fourteenth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb15"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:15"">fifteenth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb16"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:16"">sixteenth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb17"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:17"">seventeenth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb18"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:18"">eighteenth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb19"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:19"">nineteenth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb20"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:20"">twentieth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb21"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:21"">twenty first</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb22"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:22"">twenty second</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb23"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:23"">twenty third</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb24"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:24"">twenty fourth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb25"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:25"">twenty fifth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb26"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:26"">twenty sixth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb27"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:27"">twenty seventh</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb28"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:28"">twenty eighth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb29"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:29"">twenty ninth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb30"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:30"">thirtieth</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMNumb31"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""DAY:31"">thirty first</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)

        sl.Append("<RULE NAME=""MonthNumber"">" & vbCrLf)

        sl.Append("<L>" & vbCrLf)
        For i = 1 To 31
            sl.Append(vbTab & VR_Utilities.RuleRef("RULEMNumb" & i.ToString) & vbCrLf)
        Next
        sl.Append("</L>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)


        MonthNumberList = sl.ToString

    End Function

    ''' <summary>
    ''' Builds RULEMName1 to RULEMName14: the first twelve names from GetMonthNameArray as MNTH:1 to
    ''' MNTH:12, each with an optional leading "on", then "next month" as MNTH:+1 and "this month"
    ''' as MNTH:0, and a MonthName list over all fourteen.
    ''' </summary>
    Private Function MonthNameList() As String
        Dim sl As New System.Text.StringBuilder
        Dim i As Integer
        Dim MNames() As String

        MNames = Global_Utils.GetMonthNameArray(False, False)

        ' Fewer than twelve names returns an empty string, so no month rules are emitted at all
        ' rather than a partial list.
        If UBound(MNames) < 11 Then
            Return ""
        End If

        For i = 0 To 11

            sl.Append("<RULE NAME=""RULEMName" & (i + 1).ToString & """>" & vbCrLf)
            sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MNTH:" & (i + 1).ToString & """>?on " & MNames(i) & "</P></P>" & vbCrLf)
            sl.Append("</RULE>" & vbCrLf)

        Next i

        sl.Append("<RULE NAME=""RULEMName13"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MNTH:+1"">next month ?on</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEMName14"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MNTH:0"">this month ?on</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)

        sl.Append("<RULE NAME=""MonthName"">" & vbCrLf)

        sl.Append("<L>" & vbCrLf)
        For i = 1 To 14
            sl.Append(vbTab & VR_Utilities.RuleRef("RULEMName" & i.ToString) & vbCrLf)
        Next i
        sl.Append("</L>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)

        MonthNameList = sl.ToString

    End Function


    ''' <summary>
    ''' Twelve rules tag the NumToWord text for 1 to 12 with HR::1 to HR::12, followed by a
    ''' HourNames list of them.
    ''' </summary>
    Private Function Hours_List() As String
        Dim sl As New System.Text.StringBuilder
        Dim i As Integer

        Dim StrUp As String = ""
        For i = 1 To 12
            sl.Append("<RULE NAME=""RULEHour" & i.ToString & """>" & vbCrLf)
            StrUp = VR_Utilities.NumToWord(CDec(i))
            sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""HR::" & i.ToString & """>" & StrUp & "</P></P>" & vbCrLf)
            sl.Append("</RULE>" & vbCrLf)
        Next

        sl.Append("<RULE NAME=""HourNames"">" & vbCrLf)

        sl.Append("<L>" & vbCrLf)
        For i = 1 To 12
            sl.Append(vbTab & VR_Utilities.RuleRef("RULEHour" & i.ToString) & vbCrLf)
        Next
        sl.Append("</L>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)

        Hours_List = sl.ToString

    End Function

    Private Function Minute_List() As String
        Dim sl As New System.Text.StringBuilder
        Dim i As Integer

        Dim StrUp As String = ""
        For i = 0 To 59
            sl.Append("<RULE NAME=""RULEMinute" & i.ToString & """>" & vbCrLf)
            StrUp = VR_Utilities.NumToWord(CDec(i))
            ' Minutes 1 to 9 are spoken with a leading "oh" and get a zero-padded value, so 7
            ' gives "MN::07"; 0 and 10 to 59 keep the plain number, so 0 gives "MN::0".
            If i > 0 And i < 10 Then
                sl.Append("<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MN::0" & i.ToString & """>oh " & StrUp & "</P></P>" & vbCrLf)
            Else
                sl.Append("<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MN::" & i.ToString & """>" & StrUp & "</P></P>" & vbCrLf)
            End If
            sl.Append("</RULE>" & vbCrLf)
        Next
        ' RULEMinute60 does not stand for minute 60: it tags "oh clock" as MN::00, and the list
        ' loop below runs to 60 so that it is included.
        sl.Append("<RULE NAME=""RULEMinute60"">" & vbCrLf)
        sl.Append("<P><P PROPNAME=""TYPE_STRING"" VALSTR=""MN::00"">oh clock</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)

        sl.Append("<RULE NAME=""MinuteNames"">" & vbCrLf)

        sl.Append("<L>" & vbCrLf)
        For i = 0 To 60
            sl.Append(VR_Utilities.RuleRef("RULEMinute" & i.ToString))
        Next
        sl.Append("</L>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)

        Minute_List = sl.ToString

    End Function


    ''' <summary>
    ''' Five phrasings map to two values: "A M" and "in the morning" give AM, while "P M", "in the
    ''' evening" and "in the afternoon" give PM.
    ''' </summary>
    Private Function AMPM_List() As String
        Dim sl As New System.Text.StringBuilder
        Dim i As Integer


        sl.Append("<RULE NAME=""RULEAMPM1"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""AM"">A M</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEAMPM2"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""PM"">P M</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEAMPM3"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""AM"">in the morning</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEAMPM4"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""PM"">in the evening</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)
        sl.Append("<RULE NAME=""RULEAMPM5"">" & vbCrLf)
        sl.Append(vbTab & "<P><P PROPNAME=""TYPE_STRING"" VALSTR=""PM"">in the afternoon</P></P>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)


        sl.Append("<RULE NAME=""AMPMNames"">" & vbCrLf)

        sl.Append("<L>" & vbCrLf)
        For i = 1 To 5
            sl.Append(vbTab & VR_Utilities.RuleRef("RULEAMPM" & i.ToString) & vbCrLf)
        Next
        sl.Append("</L>" & vbCrLf)
        sl.Append("</RULE>" & vbCrLf)

        AMPM_List = sl.ToString

    End Function

    ''' <summary>
    ''' Only empties mGrammarCommand; On Error Resume Next lets any error in that assignment pass
    ''' without being raised.
    ''' </summary>
    Public Sub RemoveAllVoiceCommands()

        On Error Resume Next

        mGrammarCommand = ""
    End Sub

End Class
End Namespace
