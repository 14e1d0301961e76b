''' <summary>
''' Time of day trigger and condition: at a time, at or around sunrise/sunset, and (as conditions) before/after a time, day or night, between two times.
''' </summary>
<Serializable()>
Public Class EvTrig_TIME
    Implements EvTrig_BASE

    Private mvarMessage As String = ""
    ''' <summary>
    ''' Holds a TIME_SUBTYPE number as posted. Numbers 12 to 15 and any unknown value are never
    ''' configured.
    ''' </summary>
    Private mvarTriggerSubType As Integer
    Private mvarRef As Integer
    Private mvarCondition As Boolean
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Bit flags of evTrigMISC. Each read of TriggerConfigured rewrites the TRIGGER_CONFIGURED bit.
    ''' </summary>
    Private mvarTrigMISC As UInt32

    <Newtonsoft.Json.JsonIgnore()>
    Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
        Get
            ' Nothing in the field is replaced with "" before it is returned.
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(value As String)
            If value Is Nothing Then
                mvarMessage = ""
            Else
                mvarMessage = value
            End If
        End Set
    End Property

    Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
        Get
            ' Every sub-type may serve as a condition. Which ones are listed depends on Condition
            ' in BuildUI.
            Return True
        End Get
    End Property

    Public ReadOnly Property HasConditions As Boolean
        Get
            Return HasConditions(mvarTriggerSubType)
        End Get
    End Property

    Public ReadOnly Property HasTriggers() As Boolean Implements EvTrig_BASE.HasTriggers
        Get
            Return True
        End Get
    End Property

    Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
        Get
            Return mvarTriggerSubType
        End Get
        Set(ByVal value As Integer)
            mvarTriggerSubType = value
        End Set
    End Property

    Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
        Get
            ' BuildUI walks 1 to 16 and skips the unnamed numbers 12 to 15.
            Return 16
        End Get
    End Property

    Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
        Get
            Return SubTriggerName(mvarTriggerSubType)
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
        Get
            Select Case iSubTrig
                Case 1 : Return "At a specific time"
                Case 2 : Return "Before a specific time"
                Case 3 : Return "After a specific time"
                Case 4 : Return "At sunrise"
                Case 5 : Return "Before sunrise"
                Case 6 : Return "After sunrise"
                Case 7 : Return "At sunset"
                Case 8 : Return "Before sunset"
                Case 9 : Return "After sunset"
                Case 10 : Return "It is nighttime"
                Case 11 : Return "It is daytime"
                ' An empty name hides the entry from the drop list, and FormatUI treats it as no
                ' option selected.
                Case 12 : Return ""
                Case 13 : Return ""
                Case 14 : Return ""
                Case 15 : Return ""
                Case 16 : Return "Between two times"
                Case Else : Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Reading this property also sets or clears TRIGGER_CONFIGURED in the flags.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
            ' Recomputed on each read. For Nighttime and Daytime the result changes when Condition
            ' changes.
            Dim Configured As Boolean = IsConfigured()
            If Configured Then
                Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
            Else
                Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
            End If
            Return Configured
        End Get
    End Property

    Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
        Get
            Return "The Time is..."
        End Get
    End Property

    ''' <summary>
    ''' Json.NET leaves a 0 out of the written JSON and puts 0 back when the property is missing.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
        Get
            Return mvarTriggerGroupID
        End Get
        Set(ByVal value As Short)
            mvarTriggerGroupID = value
        End Set
    End Property

    Public Property evRef() As Integer Implements EvTrig_BASE.evRef
        Get
            Return mvarRef
        End Get
        Set(ByVal value As Integer)
            mvarRef = value
        End Set
    End Property

    Public ReadOnly Property TriggerType() As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
        Get
            Return TRIGGER_TYPE.TYPE_TIME
        End Get
    End Property

    Public Property iTrigMisc() As UInteger Implements EvTrig_BASE.iTrigMisc
        Get
            Return mvarTrigMISC
        End Get
        Set(ByVal value As UInteger)
            mvarTrigMISC = value
        End Set
    End Property

    Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
        ' Nonzero when any bit of the mask is set in the flags, which reads as True.
        If (mvarTrigMISC And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
        ' Sets the mask bits and keeps all other bits.
        mvarTrigMISC = mvarTrigMISC Or Misc
    End Sub

    Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
        ' Clears only the mask bits and keeps the rest.
        mvarTrigMISC = mvarTrigMISC And Not (Misc)
    End Sub

    ''' <summary>
    ''' Condition decides both what BuildUI offers and how TriggerTrue matches: the whole minute for
    ''' a condition, the exact second for a trigger.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
        Get
            Return mvarCondition
        End Get
        Set(ByVal value As Boolean)
            mvarCondition = value
        End Set
    End Property

    ''' <summary>
    ''' Sub-triggers, numbered as the event pages post them. 12 to 15 are no longer offered and
    ''' never hold.
    ''' </summary>
    Public Enum TIME_SUBTYPE As Integer
        Time = 1
        Before = 2
        After = 3
        Sunrise = 4
        BeforeSunrise = 5
        AfterSunrise = 6
        Sunset = 7
        BeforeSunset = 8
        AfterSunset = 9
        Nighttime = 10
        Daytime = 11
        Between = 16
    End Enum

    'the time of day (the date part is not used), the offset from sunrise/sunset and the span of "between"
    Public ev_time As Date = Date.MinValue
    Public ev_offset As TimeSpan = New TimeSpan(0)
    ''' <summary>
    ''' Only the time of day is compared. Equal from and to times leave Between unconfigured.
    ''' </summary>
    Public ev_between_time_from As Date = Date.MinValue
    Public ev_between_time_to As Date = Date.MinValue
    ''' <summary>
    ''' Random delay in minutes added to the trigger time of an event that inserts a random
    ''' (security) delay; renewed at midnight and noon.
    ''' </summary>
    Public security_offset As Integer = 0

    Private Function IsConfigured() As Boolean
        Select Case mvarTriggerSubType
            Case TIME_SUBTYPE.Time, TIME_SUBTYPE.Before, TIME_SUBTYPE.After
                Return True
            ' Sun-based sub-types need no input, since a zero offset means the sun time itself.
            Case TIME_SUBTYPE.Sunrise, TIME_SUBTYPE.BeforeSunrise, TIME_SUBTYPE.AfterSunrise, TIME_SUBTYPE.Sunset, TIME_SUBTYPE.BeforeSunset, TIME_SUBTYPE.AfterSunset
                Return True
            Case TIME_SUBTYPE.Nighttime, TIME_SUBTYPE.Daytime
                ' Night and day are states rather than moments, so they count as configured only
                ' when used as conditions.
                Return mvarCondition
            Case TIME_SUBTYPE.Between
                ' A span whose from and to times are equal can't hold, so it isn't configured. The
                ' date parts are ignored.
                Return ev_between_time_from.TimeOfDay <> ev_between_time_to.TimeOfDay
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' The moment of the day this trigger names, or Nothing for the sub-types that name no moment.
    ''' Sunrise and sunset come from today's calculation; a random security delay is added.
    ''' </summary>
    Public Function TriggerTimeOfDay() As TimeSpan?
        Dim t As TimeSpan
        Select Case mvarTriggerSubType
            Case TIME_SUBTYPE.Time, TIME_SUBTYPE.Before, TIME_SUBTYPE.After
                ' Before and After share the stored time with Time, and TriggerTrue compares
                ' against it.
                t = ev_time.TimeOfDay
            Case TIME_SUBTYPE.Sunrise
                ' Uses today's sunrise. If the daily calculation hasn't run, gSunriseDt is the
                ' default Date, whose time of day is midnight.
                t = Global_Vars2.gSunriseDt.TimeOfDay
            Case TIME_SUBTYPE.BeforeSunrise
                ' Before-offsets subtract and after-offsets add. A result below zero or past
                ' midnight is wrapped below.
                t = Global_Vars2.gSunriseDt.TimeOfDay.Subtract(ev_offset)
            Case TIME_SUBTYPE.AfterSunrise
                t = Global_Vars2.gSunriseDt.TimeOfDay.Add(ev_offset)
            Case TIME_SUBTYPE.Sunset
                t = Global_Vars2.gSunsetDt.TimeOfDay
            Case TIME_SUBTYPE.BeforeSunset
                t = Global_Vars2.gSunsetDt.TimeOfDay.Subtract(ev_offset)
            Case TIME_SUBTYPE.AfterSunset
                t = Global_Vars2.gSunsetDt.TimeOfDay.Add(ev_offset)
            Case Else
                ' Nighttime, Daytime, Between and any unknown number name no single moment.
                Return Nothing
        End Select
        ' The random delay applies to every moment-based sub-type, the fixed time included;
        ' 07:00:00 with a delay of 12 gives 07:12:00.
        If security_offset <> 0 Then t = t.Add(TimeSpan.FromMinutes(security_offset))
        ' an offset that crosses midnight wraps into the same day
        t = TimeSpan.FromSeconds(((Math.Floor(t.TotalSeconds) Mod 86400) + 86400) Mod 86400)
        Return t
    End Function

    ''' <summary>
    ''' A trigger is true in the second of its time (in the minute while catching up, which steps a
    ''' minute at a time). As a condition, Time holds during that minute, Before/After compare with
    ''' the time, Nighttime is before sunrise or after sunset, Daytime the rest, and Between holds
    ''' from the first time up to the second (across midnight when the second is earlier).
    ''' </summary>
    Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean
        Try
            ' Reading TriggerConfigured refreshes the flag. An unconfigured trigger is never true.
            If Not TriggerConfigured Then Return False
            ' Whole seconds since midnight; the date part is ignored.
            Dim now_s As Double = Math.Floor(TimeVal.TimeOfDay.TotalSeconds)
            Select Case mvarTriggerSubType
                Case TIME_SUBTYPE.Nighttime, TIME_SUBTYPE.Daytime
                    ' Night runs from sunset, inclusive, to sunrise, exclusive. With sunrise 06:30
                    ' and sunset 19:45, both 06:29:59 and 19:45:00 are night, while 06:30:00 is
                    ' day.
                    Dim night As Boolean = (TimeVal.TimeOfDay < Global_Vars2.gSunriseDt.TimeOfDay) Or (TimeVal.TimeOfDay >= Global_Vars2.gSunsetDt.TimeOfDay)
                    If mvarTriggerSubType = TIME_SUBTYPE.Nighttime Then Return night
                    Return Not night
                Case TIME_SUBTYPE.Between
                    Dim f As Double = Math.Floor(ev_between_time_from.TimeOfDay.TotalSeconds)
                    Dim t As Double = Math.Floor(ev_between_time_to.TimeOfDay.TotalSeconds)
                    ' Same-day span: from 09:00 to 17:00 holds from 09:00:00 up to 16:59:59.
                    If f < t Then Return now_s >= f And now_s < t
                    ' Span across midnight: from 22:00 to 06:00 holds at 23:00 and at 05:00, but
                    ' not at 12:00.
                    Return now_s >= f Or now_s < t
                Case TIME_SUBTYPE.Before
                    ' As a condition, Before holds up to the second before the target, with the
                    ' security delay and the wrap included. As a trigger, Before falls through to
                    ' the moment check below.
                    If mvarCondition Then Return now_s < Math.Floor(TriggerTimeOfDay.Value.TotalSeconds)
                Case TIME_SUBTYPE.After
                    ' After starts one second past the target, so the target second itself is
                    ' neither before nor after.
                    If mvarCondition Then Return now_s > Math.Floor(TriggerTimeOfDay.Value.TotalSeconds)
            End Select

            Dim tod As TimeSpan? = TriggerTimeOfDay()
            If Not tod.HasValue Then Return False
            Dim target As Double = tod.Value.TotalSeconds
            ' A condition, or a catching-up pass, matches on the whole minute. Target 07:15:30 is
            ' 26130 s, which is minute 435; 07:15:05 is 26105 s, also minute 435, so it holds.
            If mvarCondition Or Global_Vars2.gCatchingUp Then
                Return Math.Floor(now_s / 60) = Math.Floor(target / 60)
            End If
            ' Otherwise only the exact second fires. TriggerTimeOfDay returns whole seconds, so
            ' the equality with now_s can match.
            Return now_s = target
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Checking time trigger: " & ex.Message, "", 0, "HomeSeer", 0, True)
            ' Errors are logged and count as not true.
            Return False
        End Try
    End Function

#Region "UI"
    Private Shared Function TimeText(d As Date) As String
        ' 24-hour form with seconds, such as 19:05:00; it pre-fills the text boxes and the
        ' summary. The date part is not shown.
        Return d.ToString("HH:mm:ss")
    End Function

    Public Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
        Dim sb As New Text.StringBuilder
        Try
            Dim dd As New clsJQuery.jqDropList("TimeSubType" & sUnique, "Events", True)
            For i As Integer = 1 To SubTriggerCount
                Dim s As String = SubTriggerName(i)
                If s = "" Then Continue For
                ' Before, After, Nighttime, Daytime and Between are offered only when this is a
                ' condition.
                If (i = TIME_SUBTYPE.Before Or i = TIME_SUBTYPE.After Or i = TIME_SUBTYPE.Nighttime Or i = TIME_SUBTYPE.Daytime Or i = TIME_SUBTYPE.Between) And Not mvarCondition Then Continue For
                dd.AddItem(s, i.ToString, i = mvarTriggerSubType)
            Next
            sb.Append(dd.Build)
            ' The input shown follows the stored sub-type. A newly chosen type gets its input only
            ' after it has been posted and the form is built again.
            Select Case mvarTriggerSubType
                Case TIME_SUBTYPE.Time, TIME_SUBTYPE.Before, TIME_SUBTYPE.After
                    Dim tb As New clsJQuery.jqTextBox("TimeValue" & sUnique, "text", TimeText(ev_time), "Events", 10, True)
                    sb.Append(Web_UI_Util.AddNBSP(1) & tb.Build)
                ' The offset sub-types get a picker. Plain sunrise and sunset take no input and
                ' fall outside this Select.
                Case TIME_SUBTYPE.BeforeSunrise, TIME_SUBTYPE.AfterSunrise, TIME_SUBTYPE.BeforeSunset, TIME_SUBTYPE.AfterSunset
                    Dim ts As New clsJQuery.jqTimeSpanPicker("TimeOffset" & sUnique, "", "Events", True)
                    ts.showSeconds = True
                    ' Days are hidden because an offset stays within one day.
                    ts.showDays = False
                    ts.defaultTimeSpan = ev_offset
                    sb.Append(Web_UI_Util.AddNBSP(1) & ts.Build)
                Case TIME_SUBTYPE.Between
                    Dim tf As New clsJQuery.jqTextBox("BetweenFrom" & sUnique, "text", TimeText(ev_between_time_from), "Events", 10, True)
                    Dim tt As New clsJQuery.jqTextBox("BetweenTo" & sUnique, "text", TimeText(ev_between_time_to), "Events", 10, True)
                    sb.Append(Web_UI_Util.AddNBSP(1) & tf.Build & " and " & tt.Build)
            End Select
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception building time trigger UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return sb.ToString
    End Function

    ''' <summary>
    ''' TimeSubType picks the sub-trigger, TimeValue the time, TimeOffset the offset from
    ''' sunrise/sunset, BetweenFrom/BetweenTo the span. A value that can't be read is reported.
    ''' </summary>
    Public Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Dim sb As New Text.StringBuilder
        Try
            Dim collection As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
            For i As Integer = 0 To collection.Count - 1
                Dim key As String = collection.GetKey(i)
                If Global_Utils.StringIsNullOrEmpty(key) Then Continue For
                ' The "id" key is not a control of this trigger.
                If key.Trim = "id" Then Continue For
                Dim value As String = collection(key)
                If value Is Nothing Then value = ""
                value = value.Trim
                Dim EInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                ' Keys the page builder can't decode are not controls of this form.
                If Not EInfo.Decoded Then Continue For
                ' Only controls for this group and this trigger ID are applied; those of other
                ' triggers in the same post are skipped.
                If EInfo.EventTriggerGroupID <> mvarTriggerGroupID Or EInfo.TriggerORActionID <> TriggerID Then Continue For
                Dim d As Date
                Select Case EInfo.Name_or_ID
                    Case "TimeSubType"
                        ' A non-numeric value is ignored. Any number is stored as given, and one
                        ' without a name just leaves the trigger unconfigured.
                        If IsNumeric(value) Then mvarTriggerSubType = CInt(value)
                    Case "TimeValue", "BetweenFrom", "BetweenTo"
                        ' Date.TryParse accepts a bare time such as "07:15:00" and gives it
                        ' today's date, which is ignored later anyway.
                        If Not Date.TryParse(value, d) Then
                            sb.Append("The time " & value & " is not a valid time.")
                            ' The bad value is reported, and the stored time is kept.
                            Continue For
                        End If
                        If EInfo.Name_or_ID = "TimeValue" Then ev_time = d
                        If EInfo.Name_or_ID = "BetweenFrom" Then ev_between_time_from = d
                        If EInfo.Name_or_ID = "BetweenTo" Then ev_between_time_to = d
                    Case "TimeOffset"
                        Dim ts As TimeSpan
                        If TimeSpan.TryParse(value, ts) Then
                            ' A value such as "00:30:00" gives half an hour.
                            ev_offset = ts
                        Else
                            sb.Append("The offset " & value & " is not formatted properly.")
                        End If
                End Select
            Next
        Catch ex As Exception
            ' Fields applied before the exception stay changed.
            sb.Append("Exception processing the time trigger: " & ex.Message)
        End Try
        Return sb.ToString
    End Function

    Public Function FormatUI() As String Implements EvTrig_BASE.FormatUI
        Dim sel As String = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection")
        ' The offset text is built for every sub-type but used only by the four offset ones.
        Dim off As String = sel & Global_Utils.FormatTimeSpan(ev_offset, False, True, False) & "</font>"
        Select Case mvarTriggerSubType
            Case TIME_SUBTYPE.Time : Return "The time is " & sel & TimeText(ev_time) & "</font>"
            Case TIME_SUBTYPE.Before : Return "The time is before " & sel & TimeText(ev_time) & "</font>"
            Case TIME_SUBTYPE.After : Return "The time is after " & sel & TimeText(ev_time) & "</font>"
            Case TIME_SUBTYPE.Sunrise : Return "It is " & sel & "sunrise</font>"
            Case TIME_SUBTYPE.BeforeSunrise : Return "It is " & off & " before " & sel & "sunrise</font>"
            Case TIME_SUBTYPE.AfterSunrise : Return "It is " & off & " after " & sel & "sunrise</font>"
            Case TIME_SUBTYPE.Sunset : Return "It is " & sel & "sunset</font>"
            Case TIME_SUBTYPE.BeforeSunset : Return "It is " & off & " before " & sel & "sunset</font>"
            Case TIME_SUBTYPE.AfterSunset : Return "It is " & off & " after " & sel & "sunset</font>"
            Case TIME_SUBTYPE.Nighttime : Return "It is " & sel & "nighttime</font>"
            Case TIME_SUBTYPE.Daytime : Return "It is " & sel & "daytime</font>"
            ' Shows the from and to times in stored order, so a span across midnight shows a later
            ' time followed by an earlier one.
            Case TIME_SUBTYPE.Between : Return "The time is between " & sel & TimeText(ev_between_time_from) & "</font> and " & sel & TimeText(ev_between_time_to) & "</font>"
            Case Else : Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No time option has been selected.)</font>"
        End Select
    End Function
#End Region

End Class

''' <summary>
''' The sub-trigger numbers of EvTrig_TIME as other code names them.
''' </summary>
Public Enum evSubTypeTIME As Integer
    ''' <summary>
    ''' Same number as TIME_SUBTYPE.Time, "At a specific time".
    ''' </summary>
    SpecificTime = 1
End Enum

Namespace Global.Scheduler
    Partial Public Module Global_Vars2
        ''' <summary>
        ''' Today's sunrise and sunset, set by the program's daily sun calculation.
        ''' </summary>
        Public gSunriseDt As Date
        ''' <summary>
        ''' EvTrig_TIME reads only the time of day of these two values, in TriggerTimeOfDay and in
        ''' the Nighttime/Daytime test.
        ''' </summary>
        Public gSunsetDt As Date
    End Module
End Namespace
