''' <summary>
''' Timer trigger and condition: compares the elapsed time of a named timer with a time span, or tests whether it runs.
''' </summary>
<Serializable()>
Public Class EvTrig_TIMER
    Implements EvTrig_BASE

    ''' <summary>
    ''' Backing field for UIMessage. The property turns a null value into "" on both read and write,
    ''' so callers always get a string.
    ''' </summary>
    Private mvarMessage As String = ""
    Private mvarTriggerSubType As Integer
    Private mvarRef As Integer
    Private mvarCondition As Boolean
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Bit flags for this trigger. Misc, Misc_Set and Misc_Clear test and change them, and every
    ''' read of TriggerConfigured rewrites the TRIGGER_CONFIGURED bit.
    ''' </summary>
    Private mvarTrigMISC As UInt32

    <Newtonsoft.Json.JsonIgnore()>
    Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
        Get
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

    ''' <summary>
    ''' TriggerNumber is ignored and every sub-type answers True, so this trigger can be used as a
    ''' condition whatever its sub-type.
    ''' </summary>
    Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Asks the indexed overload about the sub-type currently selected.
    ''' </summary>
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
            ' The count 5 matches the cases 1 to 5 in SubTriggerName, and BuildUI loops from 1 to
            ' this count to fill its list.
            Return 5
        End Get
    End Property

    Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
        Get
            Return SubTriggerName(mvarTriggerSubType)
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
        Get
            ' Any number outside 1 to 5, including the default 0 of an unset sub-type, gives an
            ' empty name.
            Select Case iSubTrig
                Case 1 : Return "Has a value equal to"
                Case 2 : Return "Has a value greater than"
                Case 3 : Return "Has a value less than"
                Case 4 : Return "Is running"
                Case 5 : Return "Is stopped"
                Case Else : Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Reading this property also sets or clears TRIGGER_CONFIGURED in the flags.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
            ' The state is worked out fresh on each read and copied into the flag bits. Any caller
            ' that checks TriggerConfigured, such as TriggerTrue, therefore also brings the stored
            ' flag up to date.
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
            Return "A Timer's Value is..."
        End Get
    End Property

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
            Return TRIGGER_TYPE.TYPE_TIMER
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
        ' The And of the flag word with the mask is nonzero, and so True, when any bit of
        ' CheckMisc is set. A mask of several bits returns True if only one of them is set.
        If (mvarTrigMISC And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
        ' Or sets the given bits and leaves all other bits as they were.
        mvarTrigMISC = mvarTrigMISC Or Misc
    End Sub

    Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
        ' And Not clears only the given bits.
        mvarTrigMISC = mvarTrigMISC And Not (Misc)
    End Sub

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
    ''' TimerName is marked JsonIgnore, so this public field is the member Newtonsoft writes to JSON
    ''' for the timer name.
    ''' </summary>
    Public mvarTimerName As String = ""
    ''' <summary>
    ''' The time span the timer's value is compared with.
    ''' </summary>
    Public mvarTimerTimespan As TimeSpan = New TimeSpan(0)

    <Newtonsoft.Json.JsonIgnore()>
    Public Property TimerName As String
        Get
            ' A deserialized null is turned into "" here, so later Trim and ToLower calls on the
            ' name do not fail.
            If mvarTimerName Is Nothing Then mvarTimerName = ""
            Return mvarTimerName
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            mvarTimerName = value
        End Set
    End Property

    Public Sub SetTimerName(sName As String)
        ' Goes through the property so that a null name is stored as "".
        TimerName = sName
    End Sub

    Public Sub SetTimerTimespan(ts As TimeSpan)
        ' There is no range check, so a zero or negative span is stored as given.
        mvarTimerTimespan = ts
    End Sub

    Public Function GetTimerTimespan() As TimeSpan
        Return mvarTimerTimespan
    End Function

    Private Function IsConfigured() As Boolean
        ' A timer name is needed first. Sub-types 1 and 2 work as a trigger or as a condition,
        ' while 3 to 5 count as configured only when this entry is a condition. For example,
        ' sub-type 4 with Condition False is not configured, so TriggerTrue returns False.
        If Global_Utils.StringIsNullOrEmpty(TimerName) Then Return False
        Select Case mvarTriggerSubType
            Case 1, 2 : Return True
            Case 3 To 5 : Return mvarCondition
            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' The named timer's elapsed time (whole seconds) compared with the time span: 1 equal, 2
    ''' greater, 3 less; 4 the timer is running, 5 it is stopped. As a trigger, 1 fires in the
    ''' second the running timer reaches the span and 2 in the second it passes it; 3 to 5 are
    ''' conditions only. A missing timer never holds.
    ''' </summary>
    Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean
        Try
            If Not TriggerConfigured Then Return False
            ' The timer is looked up by name on every check. A name that no longer exists gives
            ' False rather than an error.
            Dim T As clsTIMER = Global_Vars2.EventManager.TimerGet(TimerName)
            If T Is Nothing Then Return False
            ' Both values are cut to whole seconds, so fractions never block an equality test.
            ' With a span of 1:30, an elapsed time of 89.7 s gives 89 (no match) and 90.2 s gives
            ' 90 (match while running).
            Dim el As Double = Math.Floor(T.T_Elapsed(TimeVal).TotalSeconds)
            Dim tgt As Double = Math.Floor(mvarTimerTimespan.TotalSeconds)
            Select Case mvarTriggerSubType
                Case 1 : Return T.Running And el = tgt
                Case 2
                    ' As a condition this is a plain greater-than test. As a trigger it holds only
                    ' while the floored elapsed time is exactly one past the target: with a target
                    ' of 90, elapsed 91 gives True and 92 gives False.
                    If mvarCondition Then Return el > tgt
                    Return T.Running And el = tgt + 1
                ' Unlike 1 and 2, this does not test Running, so a stopped timer whose elapsed
                ' time is under the span also holds.
                Case 3 : Return el < tgt
                Case 4 : Return T.Running
                Case 5 : Return Not T.Running
            End Select
        Catch ex As Exception
            ' The error is logged, and control falls through to the final False.
            Global_Utils.WriteMon("Error", "Checking timer trigger for " & TimerName & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return False
    End Function

#Region "UI"
    Public Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
        Dim sb As New Text.StringBuilder
        Try
            Dim dn As New clsJQuery.jqDropList("TimerName" & sUnique, "Events", True)
            ' The empty first entry is pre-selected when no timer name is set.
            dn.AddItem("", "", TimerName = "")
            Dim tl As clsTIMER() = Global_Vars2.EventManager.GetTimers
            If tl IsNot Nothing Then
                For Each t As clsTIMER In tl
                    If t Is Nothing Then Continue For
                    ' The current timer is selected by a trimmed, case-insensitive name match.
                    dn.AddItem(t.TimerName, t.TimerName, t.TimerName.Trim.ToLower = TimerName.Trim.ToLower)
                Next
            End If
            sb.Append("Timer: " & dn.Build)
            Dim dd As New clsJQuery.jqDropList("TimerSubType" & sUnique, "Events", True)
            For i As Integer = 1 To SubTriggerCount
                ' Sub-types 3 to 5 are offered only when this entry is a condition, which matches
                ' the rule in IsConfigured.
                If i > 2 And Not mvarCondition Then Continue For
                dd.AddItem(SubTriggerName(i), i.ToString, i = mvarTriggerSubType)
            Next
            sb.Append(Web_UI_Util.AddNBSP(1) & dd.Build)
            ' The time-span picker is shown only for the three comparisons, because 4 and 5 do not
            ' use the span.
            If mvarTriggerSubType >= 1 And mvarTriggerSubType <= 3 Then
                Dim ts As New clsJQuery.jqTimeSpanPicker("TimerSpan" & sUnique, "", "Events", True)
                ts.showSeconds = True
                ts.showDays = True
                ts.defaultTimeSpan = mvarTimerTimespan
                sb.Append(Web_UI_Util.AddNBSP(1) & ts.Build)
            End If
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception building timer trigger UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return sb.ToString
    End Function

    Public Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        ' Empty post data changes nothing and reports no error.
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Dim sb As New Text.StringBuilder
        Try
            Dim collection As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
            For i As Integer = 0 To collection.Count - 1
                Dim key As String = collection.GetKey(i)
                If Global_Utils.StringIsNullOrEmpty(key) Then Continue For
                ' The "id" key carries no control value and is skipped.
                If key.Trim = "id" Then Continue For
                Dim value As String = collection(key)
                If value Is Nothing Then value = ""
                value = value.Trim
                ' The key is decoded into a control name plus group and trigger ids. Keys that
                ' belong to another trigger or group are skipped, so one post can carry several
                ' triggers.
                Dim EInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                If Not EInfo.Decoded Then Continue For
                If EInfo.EventTriggerGroupID <> mvarTriggerGroupID Or EInfo.TriggerORActionID <> TriggerID Then Continue For
                Select Case EInfo.Name_or_ID
                    Case "TimerName"
                        TimerName = value
                    Case "TimerSubType"
                        ' Non-numeric text leaves the sub-type unchanged. There is no range check,
                        ' so an out-of-range number is stored and IsConfigured then reports False.
                        If IsNumeric(value) Then mvarTriggerSubType = CInt(value)
                    Case "TimerSpan"
                        Dim ts As TimeSpan
                        ' On a parse failure the old span is kept and a message is returned.
                        ' TimeSpan.TryParse reads "0:01:30" as 90 seconds, while a bare "2" is
                        ' read as two days.
                        If TimeSpan.TryParse(value, ts) Then
                            mvarTimerTimespan = ts
                        Else
                            sb.Append("The time " & value & " is not formatted properly.")
                        End If
                End Select
            Next
        Catch ex As Exception
            ' Fields set before the exception keep their new values.
            sb.Append("Exception processing the timer trigger: " & ex.Message)
        End Try
        ' An empty string means every posted value was accepted.
        Return sb.ToString
    End Function

    Public Function FormatUI() As String Implements EvTrig_BASE.FormatUI
        Dim sel As String = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection")
        ' Without a timer name only the error text is shown, whatever the sub-type.
        If Global_Utils.StringIsNullOrEmpty(TimerName) Then Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No timer has been selected.)</font>"
        Dim s As String = "Timer " & sel & TimerName & "</font> "
        Dim ts As String = sel & Global_Utils.FormatTimeSpan(mvarTimerTimespan, True, True, False) & "</font>"
        Select Case mvarTriggerSubType
            Case 1 : Return s & "has a value equal to " & ts
            Case 2 : Return s & "has a value greater than " & ts
            Case 3 : Return s & "has a value less than " & ts
            Case 4 : Return s & "is running"
            Case 5 : Return s & "is stopped"
            ' Covers 0 and any other number outside 1 to 5.
            Case Else : Return s & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No timer option has been selected.)</font>"
        End Select
    End Function
#End Region

End Class
