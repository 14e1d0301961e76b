''' <summary>
''' Moon phase condition: holds while the moon is in the chosen one of eight phases.
''' </summary>
<Serializable()>
Public Class EvTrig_MOON_PHASE
    Implements EvTrig_BASE

    Private mvarMessage As String = ""
    ''' <summary>
    ''' The selected phase, 1 to 8 as named by SubTriggerName. A value of 0, or anything outside
    ''' that range, counts as not configured.
    ''' </summary>
    Private mvarTriggerSubType As Integer
    Private mvarRef As Integer
    Private mvarCondition As Boolean
    ''' <summary>
    ''' This condition's group number. ProcessPostUI only applies controls whose decoded group ID
    ''' equals it.
    ''' </summary>
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Flag bits. TriggerTrue refreshes the TRIGGER_CONFIGURED bit through TriggerConfigured on
    ''' every evaluation.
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

    Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
        Get
            ' The argument is ignored, so every phase is a condition. With HasTriggers False, the
            ' moon only gates events and never starts one.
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
            Return False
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
            ' There are eight phases, numbered 1 to 8. BuildUI loops over exactly this range to
            ' fill its drop-down.
            Return 8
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
                Case 1 : Return "New Moon"
                Case 2 : Return "Waxing Crescent"
                Case 3 : Return "First Quarter"
                Case 4 : Return "Waxing Gibbous"
                Case 5 : Return "Full Moon"
                Case 6 : Return "Waning Gibbous"
                Case 7 : Return "Last Quarter"
                Case 8 : Return "Waning Crescent"
                ' A value of 0 or any number above 8 gives an empty name. FormatUI avoids showing
                ' it by checking IsConfigured first.
                Case Else : Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Reading this property also sets or clears TRIGGER_CONFIGURED in the flags.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
            ' IsConfigured tests the range 1 to 8, so an out-of-range sub-trigger clears
            ' TRIGGER_CONFIGURED here.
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
            Return "The Moon Phase is..."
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
            Return TRIGGER_TYPE.TYPE_MOON_PHASE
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
        If (mvarTrigMISC And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
        mvarTrigMISC = mvarTrigMISC Or Misc
    End Sub

    Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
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
    ''' Length of the synodic month in days, and a new moon to count from (2000-01-06 18:14 UTC).
    ''' </summary>
    Private Const SynodicMonth As Double = 29.530588853
    ''' <summary>
    ''' Kind Utc lets MoonAge subtract it from a time already converted with ToUniversalTime, so
    ''' both sides are UTC.
    ''' </summary>
    Private Shared ReadOnly RefNewMoon As Date = New Date(2000, 1, 6, 18, 14, 0, DateTimeKind.Utc)

    Private Function IsConfigured() As Boolean
        ' Both ends are inclusive: 8 passes, while 0 and 9 fail.
        Return mvarTriggerSubType >= 1 And mvarTriggerSubType <= 8
    End Function

    ''' <summary>
    ''' Age of the moon in days (0 = new moon) at the given local time.
    ''' </summary>
    Public Shared Function MoonAge(ByVal TimeVal As Date) As Double
        ' ToUniversalTime treats a time of kind Local or Unspecified as local and converts it; a
        ' time already of kind Utc is kept as it is.
        Dim days As Double = TimeVal.ToUniversalTime.Subtract(RefNewMoon).TotalDays
        ' VB Mod on Double keeps the sign of the dividend, so a time before the reference new moon
        ' gives a negative remainder.
        Dim age As Double = days Mod SynodicMonth
        ' Brings such a remainder into the range 0 to one month. For example, 10 days before the
        ' reference gives -10, and -10 + 29.53 = 19.53 days.
        If age < 0 Then age += SynodicMonth
        Return age
    End Function

    ''' <summary>
    ''' The phase (1 to 8, the sub-trigger numbers) at the given time: the cycle is cut in eight
    ''' equal parts centred on new, first quarter, full and last quarter.
    ''' </summary>
    Public Shared Function MoonPhase(ByVal TimeVal As Date) As Integer
        ' Each part is about 3.69 days.
        Dim part As Double = SynodicMonth / 8
        ' Adding half a part centres each phase on its point. Age 0 gives (0 + 1.85) / 3.69 = 0.5,
        ' floor 0, so phase 1 (New Moon). Age 14.77 gives 4.5, floor 4, so phase 5 (Full Moon).
        ' Age 28 gives about 8.09, floor 8, and Mod 8 wraps it to 0, back to New Moon.
        Dim p As Integer = CInt(Math.Floor((MoonAge(TimeVal) + part / 2) / part)) Mod 8
        Return p + 1
    End Function

    Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean
        ' Reading TriggerConfigured also refreshes the flag. An unset or out-of-range phase never
        ' matches.
        If Not TriggerConfigured Then Return False
        Return MoonPhase(TimeVal) = mvarTriggerSubType
    End Function

#Region "UI"
    Public Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
        Dim sb As New Text.StringBuilder
        ' If an exception occurs, the builder stays empty, because the text is appended only after
        ' dd.Build returns. The caller then gets an empty string and the error goes to the log.
        Try
            ' The control name ends in sUnique so several copies on one page stay apart.
            ' ProcessPostUI acts on the decoded name "MoonPhase".
            Dim dd As New clsJQuery.jqDropList("MoonPhase" & sUnique, "Events", True)
            For i As Integer = 1 To SubTriggerCount
                ' The third argument marks the stored phase as selected; with sub-trigger 0, no
                ' item is selected.
                dd.AddItem(SubTriggerName(i), i.ToString, i = mvarTriggerSubType)
            Next
            sb.Append("The moon is " & dd.Build)
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception building moon phase UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return sb.ToString
    End Function

    Public Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        ' A null or empty post changes nothing and reports no error.
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Try
            ' ParseQueryString splits the form-encoded post into decoded name/value pairs.
            Dim collection As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
            For i As Integer = 0 To collection.Count - 1
                Dim key As String = collection.GetKey(i)
                If Global_Utils.StringIsNullOrEmpty(key) Then Continue For
                ' The "id" field is not one of this condition's controls.
                If key.Trim = "id" Then Continue For
                Dim value As String = collection(key)
                If value Is Nothing Then value = ""
                Dim EInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                ' Keys that do not decode as event controls are skipped.
                If Not EInfo.Decoded Then Continue For
                ' Only controls of this condition's group and of the trigger ID passed in are
                ' applied, so posted fields for other triggers are ignored.
                If EInfo.EventTriggerGroupID <> mvarTriggerGroupID Or EInfo.TriggerORActionID <> TriggerID Then Continue For
                ' The value is not range-checked: a number outside 1 to 8 is stored and then makes
                ' IsConfigured false. CInt rounds a fraction, so "2.6" becomes 3. A number too
                ' large for Integer throws, and the Catch below reports it.
                If EInfo.Name_or_ID = "MoonPhase" And IsNumeric(value.Trim) Then mvarTriggerSubType = CInt(value.Trim)
            Next
        Catch ex As Exception
            ' A non-empty return carries the error text, while an empty return means the post was
            ' applied.
            Return "Exception processing the moon phase condition: " & ex.Message
        End Try
        Return ""
    End Function

    Public Function FormatUI() As String Implements EvTrig_BASE.FormatUI
        ' This check comes first so an unset phase shows the error text instead of an empty name.
        If Not IsConfigured() Then Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No moon phase has been selected.)</font>"
        ' Only the phase name is wrapped in the selection style, for example "The moon phase is
        ' Full Moon".
        Return "The moon phase is " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & SubTriggerName(mvarTriggerSubType) & "</font>"
    End Function
#End Region

End Class
