''' <summary>
''' Run-event action: names another event to run, now or after a delay.
''' </summary>
<Serializable()>
Public Class EvACT_RUN_EVENT
    Implements EvAct_BASE

    Private mvarevref As Integer
    Private mvaraction_order As Integer
    ''' <summary>
    ''' Holds the evActMISC bit flags shared by MiscCheck, Misc_Set, Misc_Clear and the Misc
    ''' property.
    ''' </summary>
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    Private mvarMessage As String = ""

    <Newtonsoft.Json.JsonIgnore()>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            ' The getter repairs a null field to an empty string, and the setter stores an empty
            ' string for Nothing.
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
            Return "Run Another Event"
        End Get
    End Property

    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' The result is true when CheckMisc and the flags share a bit. Flags 3 with check 2 give
        ' True; with check 4 they give False.
        If mvar_aMisc And CheckMisc Then
            MiscCheck = True
        Else
            MiscCheck = False
        End If
    End Function

    Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' Sets the given bits; bits already set stay set.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' Clears just the given bits: flags 3 cleared with 1 become 2.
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
    ''' Json.NET skips writing an order of 0 and populates 0 when the property is missing on
    ''' reading.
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
            Return ACTION_TYPE.ACTION_RUN_EVENT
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
            ' The configured state is recomputed from the event manager on every read, so it turns
            ' false once the chosen event is gone.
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
    ''' The event to run; with a delay it is run later by a one-time helper event, with
    ''' Check_Conditions only when its own conditions hold, with RunInSequence before the next
    ''' action of this event.
    ''' </summary>
    Public run_event_ref As Integer = 0
    ''' <summary>
    ''' A zero span means the event runs without delay; FormatUI mentions the delay only when it is
    ''' longer than 0 seconds.
    ''' </summary>
    Public Delay_Time As TimeSpan = New TimeSpan(0)
    Public Check_Conditions As Boolean = False
    Public RunInSequence As Boolean = False

    Private Function IsConfigured() As Boolean
        ' A reference below 1 means no event was chosen.
        If run_event_ref < 1 Then Return False
        If Global_Vars2.EventManager Is Nothing Then Return False
        ' The event to run must still exist when the check is made.
        Return Global_Vars2.EventManager.GetEvent(run_event_ref) IsNot Nothing
    End Function

    Public Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim sb As New Text.StringBuilder
        Try
            Dim dd As New clsJQuery.jqDropList("RunEventRef" & sUnique, "Events", True)
            ' The blank item posts 0 and is preselected while no event is chosen.
            dd.AddItem("", "0", run_event_ref < 1)
            ' A missing event manager makes this call throw. The catch logs the error and returns
            ' whatever HTML was appended before it, which is none here.
            Dim evl As List(Of EventClass) = Global_Vars2.EventManager.GetEvents("All Groups", "All Types")
            If evl IsNot Nothing Then
                For Each ev As EventClass In evl
                    If ev Is Nothing Then Continue For
                    ' The action's own event is left out of the list, so it cannot be chosen from
                    ' here.
                    If ev.evRef = mvarevref Then Continue For
                    dd.AddItem(If(ev.EvGroup Is Nothing, "", ev.EvGroup.Group & ": ") & ev.Name, ev.evRef.ToString, ev.evRef = run_event_ref)
                Next
            End If
            sb.Append("Run event " & dd.Build)
            ' The picker offers days and seconds and starts at the stored Delay_Time.
            Dim ts As New clsJQuery.jqTimeSpanPicker("RunEventDelay" & sUnique, "", "Events", True)
            ts.showSeconds = True
            ts.showDays = True
            ts.defaultTimeSpan = Delay_Time
            sb.Append(" after " & ts.Build & "<br>" & vbCrLf)
            ' Each checkbox starts from its stored flag. ProcessPostUI reads both back under the
            ' names RunEventCheckCond and RunEventInSequence.
            Dim cb As New clsJQuery.jqCheckBox("RunEventCheckCond" & sUnique, "Only if its conditions are true", "Events", True, True)
            cb.checked = Check_Conditions
            sb.Append(cb.Build)
            cb = New clsJQuery.jqCheckBox("RunEventInSequence" & sUnique, "Wait until it has finished", "Events", True, True)
            cb.checked = RunInSequence
            sb.Append(cb.Build)
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception in Run Event Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return sb.ToString
    End Function

    Public Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Dim sb As New Text.StringBuilder
        Try
            Dim collection As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
            ' Only keys present in the post are applied; a control missing from Data leaves its
            ' field unchanged.
            For i As Integer = 0 To collection.Count - 1
                Dim key As String = collection.GetKey(i)
                If Global_Utils.StringIsNullOrEmpty(key) Then Continue For
                If key.Trim = "id" Then Continue For
                Dim value As String = collection(key)
                If value Is Nothing Then value = ""
                value = value.Trim
                Dim EInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                If Not EInfo.Decoded Then Continue For
                If EInfo.TriggerORActionID <> ActionID Then Continue For
                Select Case EInfo.Name_or_ID
                    Case "RunEventRef"
                        ' Any numeric value is accepted, including 0, which clears the choice;
                        ' non-numeric input keeps the old event.
                        If IsNumeric(value) Then run_event_ref = CInt(value)
                    Case "RunEventDelay"
                        Dim ts As TimeSpan
                        ' TimeSpan.TryParse reads forms such as "00:05:00" (5 minutes) or
                        ' "1.02:03:04" (1 day, 2 hours, 3 minutes, 4 seconds).
                        If TimeSpan.TryParse(value, ts) Then
                            Delay_Time = ts
                        Else
                            ' On a bad delay the old value is kept and a message is returned. The
                            ' remaining keys are still processed.
                            sb.Append("The delay " & value & " is not formatted properly.")
                        End If
                    Case "RunEventCheckCond"
                        ' Only "checked" or "on" (in any case) turn the option on; any other
                        ' posted value turns it off.
                        Check_Conditions = (value.ToLower = "checked" Or value.ToLower = "on")
                    Case "RunEventInSequence"
                        RunInSequence = (value.ToLower = "checked" Or value.ToLower = "on")
                End Select
            Next
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception in Run Event Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in Run Event Action/Process Post UI: " & ex.Message)
        End Try
        ' An empty string means success. Otherwise it holds the delay message, the exception text,
        ' or both.
        Return sb.ToString
    End Function

    Public Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim sel As String = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection")
        Dim ev As EventClass = Nothing
        ' The event is looked up each time so the summary shows its current name, or the error
        ' when it has been deleted.
        If Global_Vars2.EventManager IsNot Nothing AndAlso run_event_ref > 0 Then ev = Global_Vars2.EventManager.GetEvent(run_event_ref)
        If ev Is Nothing Then Return "Run another event: " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No event has been selected, or it no longer exists.)</font>"
        Dim s As String = "Run another event: " & sel & ev.Name & "</font>"
        ' A delay of 0 seconds, or a negative span, adds no "after" part.
        If Delay_Time.TotalSeconds > 0 Then s &= " after " & sel & Global_Utils.FormatTimeSpan(Delay_Time, True, True, False) & "</font>"
        ' The option suffixes are appended in a fixed order: conditions first, then waiting.
        If Check_Conditions Then s &= ", only if its conditions are true"
        If RunInSequence Then s &= ", and wait until it has finished"
        Return s
    End Function

End Class
