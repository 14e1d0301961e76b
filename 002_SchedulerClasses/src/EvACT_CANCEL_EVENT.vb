''' <summary>
''' Cancel-event action: stops the running actions of the named event, or of any event.
''' </summary>
<Serializable()>
Public Class EvACT_CANCEL_EVENT
    Implements EvAct_BASE

    Private mvarevref As Integer
    Private mvaraction_order As Integer
    ''' <summary>
    ''' Holds evActMISC bits as a plain UInt32; Misc exposes it as is, and MiscCheck, Misc_Set and
    ''' Misc_Clear work on single masks.
    ''' </summary>
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    Private mvarMessage As String = ""

    ''' <summary>
    ''' Not saved. Both the getter and the setter map Nothing to "", so a read never returns
    ''' Nothing.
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
            Return "Cancel a Running Event"
        End Get
    End Property

    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' A non-zero And result converts to True, so any shared bit counts. For example, with
        ' flags = &H9, checking ACTION_CONFIGURED gives 1, which is True.
        If mvar_aMisc And CheckMisc Then
            MiscCheck = True
        Else
            MiscCheck = False
        End If
    End Function

    Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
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
    ''' With DefaultValue(0) and IgnoreAndPopulate, an order of 0 is left out of the JSON and set
    ''' back to 0 when it is missing on load.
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
            ' Fixed by the class rather than stored, so a loaded action always reports this type.
            Return ACTION_TYPE.ACTION_CANCEL_EVENT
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
            ' Because reading has this side effect, the ACTION_CONFIGURED bit in Misc reflects the
            ' last read, not the current selection. Reading the property again refreshes it.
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
    ''' The event whose running actions are stopped; Cancel_ANY_Event (posted as -2) stops every
    ''' other running event.
    ''' </summary>
    Public Cancel_evRef As Integer = 0
    ''' <summary>
    ''' Takes precedence over Cancel_evRef in IsConfigured, BuildUI and FormatUI.
    ''' </summary>
    Public Cancel_ANY_Event As Boolean = False

    Private Function IsConfigured() As Boolean
        ' The action counts as configured either for any event, or when the ref is positive and
        ' the event still exists now. An event deleted later makes the action unconfigured.
        If Cancel_ANY_Event Then Return True
        If Cancel_evRef < 1 Then Return False
        If Global_Vars2.EventManager Is Nothing Then Return False
        Return Global_Vars2.EventManager.GetEvent(Cancel_evRef) IsNot Nothing
    End Function

    Public Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim dd As New clsJQuery.jqDropList("CancelEventRef" & sUnique, "Events", True)
        Try
            ' The blank entry is selected when nothing has been chosen; its value "0" clears the
            ' selection when posted.
            dd.AddItem("", "0", Cancel_evRef < 1 And Not Cancel_ANY_Event)
            ' "-2" is the value that ProcessPostUI turns into Cancel_ANY_Event.
            dd.AddItem("(Any Event)", "-2", Cancel_ANY_Event)
            Dim evl As List(Of EventClass) = Global_Vars2.EventManager.GetEvents("All Groups", "All Types")
            If evl IsNot Nothing Then
                For Each ev As EventClass In evl
                    If ev Is Nothing Then Continue For
                    ' The label is "Group: Name" when the event has a group. An event is marked
                    ' selected only when its ref matches and any-event is off.
                    dd.AddItem(If(ev.EvGroup Is Nothing, "", ev.EvGroup.Group & ": ") & ev.Name, ev.evRef.ToString, (Not Cancel_ANY_Event) And ev.evRef = Cancel_evRef)
                Next
            End If
        Catch ex As Exception
            ' An exception is logged, and the drop-down is still returned with the items added
            ' before it occurred.
            Global_Utils.WriteMon("Error", "Exception in Cancel Event Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return "Cancel event " & dd.Build
    End Function

    Public Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' Empty post data returns "" and leaves the selection as it was.
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Dim sb As New Text.StringBuilder
        Try
            Dim collection As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
            For i As Integer = 0 To collection.Count - 1
                Dim key As String = collection.GetKey(i)
                If Global_Utils.StringIsNullOrEmpty(key) Then Continue For
                ' The "id" key is skipped. Other keys are decoded, and only a CancelEventRef
                ' control that belongs to this ActionID changes the state.
                If key.Trim = "id" Then Continue For
                Dim value As String = collection(key)
                If value Is Nothing Then value = ""
                value = value.Trim
                Dim EInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                If Not EInfo.Decoded Then Continue For
                If EInfo.TriggerORActionID <> ActionID Then Continue For
                Select Case EInfo.Name_or_ID
                    Case "CancelEventRef"
                        ' A non-numeric value is ignored and the previous choice stays. For
                        ' example, "-2" gives Cancel_evRef = -2 with Cancel_ANY_Event True, while
                        ' "17" gives 17 with the flag False.
                        If IsNumeric(value) Then
                            Cancel_evRef = CInt(value)
                            Cancel_ANY_Event = (Cancel_evRef = -2)
                        End If
                End Select
            Next
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception in Cancel Event Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in Cancel Event Action/Process Post UI: " & ex.Message)
        End Try
        ' Returns "" on success, or the exception text if parsing failed.
        Return sb.ToString
    End Function

    Public Function FormatUI() As String Implements EvAct_BASE.FormatUI
        ' sel opens a font tag with the selection style, and each return below closes it with
        ' </font>.
        Dim sel As String = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection")
        If Cancel_ANY_Event Then Return "Cancel " & sel & "any running event</font>"
        Dim ev As EventClass = Nothing
        ' The event is looked up only for a positive ref when the manager exists. Otherwise ev
        ' stays Nothing and the error text is returned.
        If Global_Vars2.EventManager IsNot Nothing AndAlso Cancel_evRef > 0 Then ev = Global_Vars2.EventManager.GetEvent(Cancel_evRef)
        If ev Is Nothing Then Return "Cancel an event: " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No event has been selected, or it no longer exists.)</font>"
        Return "Cancel event " & sel & ev.Name & "</font>"
    End Function

End Class
