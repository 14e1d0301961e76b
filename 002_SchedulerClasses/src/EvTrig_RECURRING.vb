''' <summary>
''' Recurring trigger: fires every interval from its start, every interval from the top of the hour, or once an hour.
''' </summary>
<Serializable()>
Public Class EvTrig_RECURRING
    Implements EvTrig_BASE

    ''' <summary>
    ''' Text shown back on the events page. UIMessage never returns Nothing.
    ''' </summary>
    Private mvarMessage As String = ""
    ''' <summary>
    ''' The chosen mode, 1 to 3 as named by SubTriggerName. Any other value, 0 included, leaves the
    ''' trigger unconfigured.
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
            ' A recurring trigger can't be used as a condition, whatever number is asked about.
            Return False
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
            ' Matches the three named cases of SubTriggerName; BuildUI lists modes 1 to this
            ' count.
            Return 3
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
                Case 1 : Return "Every interval"
                Case 2 : Return "Every interval, from the top of the hour"
                Case 3 : Return "Once an hour, the interval after the hour"
                ' Any other number has no name, and FormatUI reports it as "no option selected".
                Case Else : Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Reading this property also sets or clears TRIGGER_CONFIGURED in the flags.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
            ' Recomputed from the interval and mode on each read, so the flag follows the latest
            ' post.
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
            Return "This Event Recurs..."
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
            Return TRIGGER_TYPE.TYPE_RECURRING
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
        ' Clears only the mask bits; flags 0b0110 cleared with 0b0100 become 0b0010.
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
    ''' The interval. mvarRI is the older field a legacy database may still hold; the loader moves
    ''' it here.
    ''' </summary>
    Public RecurringInterval As TimeSpan = New TimeSpan(0)
    Public mvarRI As TimeSpan = New TimeSpan(0)
    ''' <summary>
    ''' Start of the current interval: the trigger fires when a whole interval has passed since
    ''' then. Date.MinValue means not started yet; the first check starts it.
    ''' </summary>
    Public Recurring_Last As Date = Date.MinValue
    ''' <summary>
    ''' Set by ProcessPostUI whenever the mode is posted: Once_Per_Hour only for mode 3, and
    ''' Reference_Hour for every mode except 1.
    ''' </summary>
    Public Once_Per_Hour As Boolean = False
    Public Reference_Hour As Boolean = False

    Private Function IsConfigured() As Boolean
        ' An interval below one second can't recur, so the trigger stays unconfigured; for
        ' example, 0.5 s counts as below.
        If RecurringInterval.TotalSeconds < 1 Then Return False
        Select Case mvarTriggerSubType
            Case 1, 2 : Return True
            ' Mode 3 matches a second within the hour, and that second only runs from 0 to 3599.
            ' An interval of an hour or more could never match, so 3599 s is the longest interval
            ' accepted.
            Case 3 : Return RecurringInterval.TotalSeconds < 3600
            Case Else : Return False
        End Select
    End Function

    Public Function GetRecurringInterval() As TimeSpan
        Return RecurringInterval
    End Function

    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property RecurringimeSpanFormatted As String
        Get
            ' Text used by FormatUI's summary line.
            Return Global_Utils.FormatTimeSpan(RecurringInterval, True, True, False)
        End Get
    End Property

    ''' <summary>
    ''' 1: every interval from its start (Recurring_Last, set at the first check). 2: every interval
    ''' counted from the top of each hour. 3: once an hour, the interval after the top of the hour.
    ''' </summary>
    Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean
        Try
            ' Reading TriggerConfigured refreshes the flag. It also guarantees the interval is at
            ' least one second, so iv is at least 1 and the Mod and division below never divide by
            ' zero.
            If Not TriggerConfigured Then Return False
            ' Works in whole seconds only, so a 90.7 s interval behaves as 90 s.
            Dim iv As Double = Math.Floor(RecurringInterval.TotalSeconds)
            ' Seconds since the top of the hour, from 0 to 3599; 12:25:10 gives 1510. The hour and
            ' the date are ignored.
            Dim intoHour As Double = TimeVal.Minute * 60 + TimeVal.Second
            Select Case mvarTriggerSubType
                Case 1
                    ' The first check, or a clock set back before the start, restarts the interval
                    ' at this moment without firing.
                    If Recurring_Last = Date.MinValue Or Recurring_Last > TimeVal Then
                        Recurring_Last = TimeVal
                        Return False
                    End If
                    ' Whole seconds since the start of the current interval.
                    Dim passed As Double = Math.Floor(TimeVal.Subtract(Recurring_Last).TotalSeconds)
                    If passed < iv Then Return False
                    ' keep the phase of the start even when checks were missed
                    Recurring_Last = Recurring_Last.AddSeconds(Math.Floor(passed / iv) * iv)
                    Return True
                Case 2
                    ' True in any second whose offset into the hour is a multiple of the interval.
                    ' With 900 s that is :00, :15, :30 and :45. An interval that doesn't divide
                    ' the hour restarts each hour: 1500 s gives :00, :25 and :50.
                    Return (intoHour Mod iv) = 0
                Case 3
                    ' True in exactly one second an hour; with 600 s that is xx:10:00.
                    Return intoHour = iv
            End Select
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Checking recurring trigger: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        ' Unknown modes and errors both end here as False.
        Return False
    End Function

#Region "UI"
    Public Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
        Dim sb As New Text.StringBuilder
        Try
            ' The drop list posts as "RecurType" plus the unique suffix, and ProcessPostUI decodes
            ' the key back to "RecurType".
            Dim dd As New clsJQuery.jqDropList("RecurType" & sUnique, "Events", True)
            For i As Integer = 1 To SubTriggerCount
                ' The current mode is marked as selected.
                dd.AddItem(SubTriggerName(i), i.ToString, i = mvarTriggerSubType)
            Next
            sb.Append(dd.Build)
            Dim ts As New clsJQuery.jqTimeSpanPicker("RecurInterval" & sUnique, "", "Events", True)
            ts.showSeconds = True
            ts.showDays = True
            ' Pre-fills the picker with the stored interval. showDays lets an interval run past 24
            ' hours.
            ts.defaultTimeSpan = RecurringInterval
            sb.Append(Web_UI_Util.AddNBSP(1) & ts.Build)
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception building recurring trigger UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        ' After an exception, whatever markup was built so far is returned.
        Return sb.ToString
    End Function

    Public Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        ' An empty post changes nothing and returns no message.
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
                ' A post can carry controls of other triggers. Only those for this group and this
                ' trigger ID are applied.
                If EInfo.EventTriggerGroupID <> mvarTriggerGroupID Or EInfo.TriggerORActionID <> TriggerID Then Continue For
                Select Case EInfo.Name_or_ID
                    Case "RecurType"
                        ' A non-numeric mode is ignored without a message.
                        If IsNumeric(value) Then
                            mvarTriggerSubType = CInt(value)
                            Once_Per_Hour = (mvarTriggerSubType = 3)
                            Reference_Hour = (mvarTriggerSubType <> 1)
                        End If
                    Case "RecurInterval"
                        Dim ts As TimeSpan
                        ' TimeSpan.TryParse reads forms such as "00:15:00" for 15 minutes or
                        ' "1.02:00:00" for one day and two hours.
                        If TimeSpan.TryParse(value, ts) Then
                            RecurringInterval = ts
                            ' A new interval restarts the phase of mode 1 at the next check.
                            Recurring_Last = Date.MinValue
                        Else
                            ' The old interval is kept, and the message goes back to the page.
                            sb.Append("The interval " & value & " is not formatted properly.")
                        End If
                End Select
            Next
        Catch ex As Exception
            ' Fields applied before the exception stay changed.
            sb.Append("Exception processing the recurring trigger: " & ex.Message)
        End Try
        Return sb.ToString
    End Function

    Public Function FormatUI() As String Implements EvTrig_BASE.FormatUI
        Dim sel As String = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection")
        Dim iv As String = sel & RecurringimeSpanFormatted & "</font>"
        ' The summary follows the stored mode; an unknown mode shows the error text.
        Select Case mvarTriggerSubType
            Case 1 : Return "Every " & iv
            Case 2 : Return "Every " & iv & " counted from the top of the hour"
            Case 3 : Return "Once an hour, " & iv & " after the hour"
            Case Else : Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No recurring option has been selected.)</font>"
        End Select
    End Function
#End Region

End Class
