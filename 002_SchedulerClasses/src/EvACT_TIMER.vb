''' <summary>
''' Timer action: starts, stops, resumes or resets a named timer.
''' </summary>
<Serializable()>
Public Class EvACT_TIMER
    Implements EvAct_BASE

    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    Private mvarMessage As String = ""

    ''' <summary>
    ''' Left out of JSON, so a message shown on the page is not saved with the event. The getter and
    ''' the setter both turn null into an empty string, so callers never need a null check.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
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

    Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            Return "Timer"
        End Get
    End Property

    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' The And gives a non-zero UInt32 when any bit of CheckMisc is set, and that converts to
        ' True. For example, with flags 6 and a check of 4, 6 And 4 = 4, which is True; a check of
        ' 1 gives 0, which is False.
        If mvar_aMisc And CheckMisc Then
            MiscCheck = True
        Else
            MiscCheck = False
        End If
    End Function

    Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' Or adds the given bits and leaves every other bit as it was.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' And Not removes only the given bits. For example, flags 6 with Misc 4 give 6 And Not 4 =
        ' 2.
        mvar_aMisc = mvar_aMisc And Not Misc
    End Sub

    Public Property Misc As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(value As UInt32)
            mvar_aMisc = value
        End Set
    End Property

    Public Property evRef As Integer Implements EvAct_BASE.evRef
        Get
            Return mvarevref
        End Get
        Set(value As Integer)
            mvarevref = value
        End Set
    End Property

    ''' <summary>
    ''' With DefaultValue and IgnoreAndPopulate, an order of 0 is left out when the object is
    ''' written to JSON. When the property is missing on reading, it is filled back in as 0.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
        Get
            Return mvaraction_order
        End Get
        Set(value As Integer)
            mvaraction_order = value
        End Set
    End Property

    Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_TIMER
        End Get
    End Property

    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return mvarActionAdvanced
        End Get
        Set(value As Boolean)
            mvarActionAdvanced = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this property also sets or clears ACTION_CONFIGURED in the flags.
    ''' </summary>
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            ' Because reading has this side effect, a check of Misc for ACTION_CONFIGURED is only
            ' current after this property has been read.
            Dim bConfigured As Boolean = IsConfigured()
            If bConfigured Then
                Me.Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Me.Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If
            Return bConfigured
        End Get
    End Property

    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        FormatUIBS = FormatUI()
    End Function

    ''' <summary>
    ''' What is done to the timer; the event page posts the number (1 = reset to a value).
    ''' </summary>
    Public Enum TIMER_ACTION_TYPE As Integer
        ''' <summary>
        ''' NONE is the unset state. IsConfigured accepts only 1 through 4, and BuildUI lists those
        ''' numbers in order after a blank item that posts 0.
        ''' </summary>
        NONE = 0
        RESET_TO_VALUE = 1
        START = 2
        [STOP] = 3
        [RESUME] = 4
    End Enum

    Private mvarTimerName As String = ""
    ''' <summary>
    ''' A number from the page that lies outside the enum is stored as it is, and IsConfigured then
    ''' returns False.
    ''' </summary>
    Public TimerAction As TIMER_ACTION_TYPE = TIMER_ACTION_TYPE.NONE
    ''' <summary>
    ''' Only used with RESET_TO_VALUE. It stays at zero ticks until a span is posted.
    ''' </summary>
    Public TimerActionResetTo As TimeSpan = New TimeSpan(0)

    Public Property TimerName As String
        Get
            ' Both accessors map null to an empty string, so the Trim and ToLower calls in BuildUI
            ' always have a string to work on.
            If mvarTimerName Is Nothing Then mvarTimerName = ""
            Return mvarTimerName
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            mvarTimerName = value
        End Set
    End Property

    Private Function IsConfigured() As Boolean
        ' A blank name fails first. After that, the action must be 1 to 4; NONE (0) or a posted 7
        ' both give False.
        If Global_Utils.StringIsNullOrEmpty(TimerName) Then Return False
        Return TimerAction >= TIMER_ACTION_TYPE.RESET_TO_VALUE And TimerAction <= TIMER_ACTION_TYPE.RESUME
    End Function

    Private Shared Function ActionText(a As TIMER_ACTION_TYPE) As String
        ' Case Else covers NONE and any out-of-range number and returns an empty label. FormatUI
        ' never reaches it, because it checks IsConfigured first.
        Select Case a
            Case TIMER_ACTION_TYPE.RESET_TO_VALUE : Return "Reset to"
            Case TIMER_ACTION_TYPE.START : Return "Start/Restart"
            Case TIMER_ACTION_TYPE.STOP : Return "Stop"
            Case TIMER_ACTION_TYPE.RESUME : Return "Resume"
            Case Else : Return ""
        End Select
    End Function

    Public Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim sb As New Text.StringBuilder
        Try
            ' Each control ID ends with sUnique so that several actions on one page post apart.
            ' ProcessPostUI compares the decoded control name with the same base text.
            Dim da As New clsJQuery.jqDropList("TimerAction" & sUnique, "Events", True)
            da.AddItem("", "0", TimerAction = TIMER_ACTION_TYPE.NONE)
            For i As Integer = 1 To 4
                ' The loop counter i is passed where the enum is expected and converted to it.
                ' Each item posts its number; for example, Stop posts 3.
                da.AddItem(ActionText(i), i.ToString, i = TimerAction)
            Next
            sb.Append(da.Build & " timer ")
            Dim dn As New clsJQuery.jqDropList("TimerName" & sUnique, "Events", True)
            dn.AddItem("", "", TimerName = "")
            ' Timers are read from the event manager each time the UI is built. A null array
            ' leaves only the blank choice, and null entries are skipped.
            Dim tl As clsTIMER() = Global_Vars2.EventManager.GetTimers
            If tl IsNot Nothing Then
                For Each t As clsTIMER In tl
                    If t Is Nothing Then Continue For
                    ' The match ignores case and surrounding spaces, so a stored " A " selects a
                    ' timer named "a".
                    dn.AddItem(t.TimerName, t.TimerName, t.TimerName.Trim.ToLower = TimerName.Trim.ToLower)
                Next
            End If
            sb.Append(dn.Build)
            ' The picker is rendered only when the stored action is already RESET_TO_VALUE. It
            ' therefore appears once that choice has been posted and the UI is built again.
            If TimerAction = TIMER_ACTION_TYPE.RESET_TO_VALUE Then
                Dim ts As New clsJQuery.jqTimeSpanPicker("TimerResetTo" & sUnique, "", "Events", True)
                ts.showSeconds = True
                ts.showDays = True
                ts.defaultTimeSpan = TimerActionResetTo
                sb.Append(" to " & ts.Build)
            End If
        Catch ex As Exception
            ' An exception stops the build part-way. The HTML built so far is still returned, and
            ' the error is logged.
            Global_Utils.WriteMon("Error", "Exception in Timer Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return sb.ToString
    End Function

    Public Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' Null or empty data changes nothing and reports no error.
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Dim sb As New Text.StringBuilder
        Try
            ' The data is URL-encoded form text, and each key names a control built by BuildUI.
            Dim collection As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
            For i As Integer = 0 To collection.Count - 1
                Dim key As String = collection.GetKey(i)
                If Global_Utils.StringIsNullOrEmpty(key) Then Continue For
                If key.Trim = "id" Then Continue For
                Dim value As String = collection(key)
                If value Is Nothing Then value = ""
                value = value.Trim
                Dim EInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                ' Keys that do not decode, or that belong to another action on the page, are
                ' skipped. This lets one post carry several actions.
                If Not EInfo.Decoded Then Continue For
                If EInfo.TriggerORActionID <> ActionID Then Continue For
                Select Case EInfo.Name_or_ID
                    Case "TimerName"
                        TimerName = value
                    Case "TimerAction"
                        ' Non-numeric text is ignored and the old action is kept. The number is
                        ' not range-checked here; IsConfigured rejects values outside 1 to 4.
                        If IsNumeric(value) Then TimerAction = CInt(value)
                    Case "TimerResetTo"
                        Dim ts As TimeSpan
                        ' TryParse accepts forms such as 00:05:00 (five minutes) or 1.02:00:00
                        ' (one day and two hours). On failure the old span stays, and the message
                        ' is returned.
                        If TimeSpan.TryParse(value, ts) Then
                            TimerActionResetTo = ts
                        Else
                            sb.Append("The time " & value & " is not formatted properly.")
                        End If
                End Select
            Next
        Catch ex As Exception
            ' Fields set before the exception keep their new values. The error is both logged and
            ' returned.
            Global_Utils.WriteMon("Error", "Exception in Timer Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in Timer Action/Process Post UI: " & ex.Message)
        End Try
        ' An empty string tells the caller that the post was accepted.
        Return sb.ToString
    End Function

    Public Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim sel As String = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection")
        ' An unconfigured action shows an error line instead of a partial sentence.
        If Not IsConfigured() Then Return "Timer: " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No timer or timer action has been selected.)</font>"
        Dim s As String = sel & ActionText(TimerAction) & "</font> timer " & sel & TimerName & "</font>"
        ' For a reset, the sentence is rebuilt with "Reset" in place of "Reset to", and the
        ' formatted span is added after "to".
        If TimerAction = TIMER_ACTION_TYPE.RESET_TO_VALUE Then s = sel & "Reset</font> timer " & sel & TimerName & "</font> to " & sel & Global_Utils.FormatTimeSpan(TimerActionResetTo, True, True, False) & "</font>"
        Return s
    End Function

End Class
