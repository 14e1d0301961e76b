''' <summary>
''' Counter action: increments, decrements or resets a named counter, by one or by a value.
''' </summary>
<Serializable()>
Public Class EvACT_COUNTER
    Implements EvAct_BASE

    ''' <summary>
    ''' Backing fields for the interface properties; mvar_aMisc is the flag word shared by
    ''' MiscCheck, Misc_Set, Misc_Clear and Misc.
    ''' </summary>
    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    Private mvarMessage As String = ""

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
            Return "Counter"
        End Get
    End Property

    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' Any nonzero result of the And counts as True, so checking a combination of flags is True
        ' when any one of them is set: flags 1 checked against 5 give 1, which is True.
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
        ' And Not drops just the given bits; flags 6 cleared of 2 leave 4.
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
    ''' Json.NET omits an order of 0 when writing and supplies 0 when the property is missing on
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
            Return ACTION_TYPE.ACTION_COUNTER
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
            Dim bConfigured As Boolean = IsConfigured()
            If bConfigured Then
                ' The flag is rewritten on every read, so it reflects the state as of the last
                ' read of this property.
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
    ''' What is done to the counter; the by-X and reset-to actions use CounterActionValue.
    ''' </summary>
    Public Enum COUNTER_ACTION_TYPE As Integer
        ''' <summary>
        ''' These values are posted as numbers by the BuildUI drop list; INCREMENT through
        ''' RESET_TO_VALUE must stay 1 to 6 to match the loop there and the range in IsConfigured.
        ''' </summary>
        NONE = 0
        INCREMENT = 1
        DECREMENT = 2
        RESET = 3
        INC_BY_X = 4
        DEC_BY_X = 5
        RESET_TO_VALUE = 6
    End Enum

    Private mvarCounterName As String = ""
    Public CounterAction As COUNTER_ACTION_TYPE = COUNTER_ACTION_TYPE.NONE
    ''' <summary>
    ''' Within this class it is shown in BuildUI and FormatUI only for the three actions UsesValue
    ''' names; for plain increment, decrement and reset it is kept but not displayed.
    ''' </summary>
    Public CounterActionValue As Double = 0

    Public Property CounterName As String
        Get
            ' Never returns Nothing, which lets IsConfigured and BuildUI trim and compare it
            ' without a check.
            If mvarCounterName Is Nothing Then mvarCounterName = ""
            Return mvarCounterName
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            mvarCounterName = value
        End Set
    End Property

    Private Function IsConfigured() As Boolean
        ' Both a counter name and an action from 1 to 6 are needed; a name with no action, or an
        ' action with no name, stays unconfigured.
        If Global_Utils.StringIsNullOrEmpty(CounterName) Then Return False
        Return CounterAction >= COUNTER_ACTION_TYPE.INCREMENT And CounterAction <= COUNTER_ACTION_TYPE.RESET_TO_VALUE
    End Function

    Private Shared Function ActionText(a As COUNTER_ACTION_TYPE) As String
        Select Case a
            Case COUNTER_ACTION_TYPE.INCREMENT : Return "Increment"
            Case COUNTER_ACTION_TYPE.DECREMENT : Return "Decrement"
            Case COUNTER_ACTION_TYPE.RESET : Return "Reset"
            Case COUNTER_ACTION_TYPE.INC_BY_X : Return "Increment by"
            Case COUNTER_ACTION_TYPE.DEC_BY_X : Return "Decrement by"
            Case COUNTER_ACTION_TYPE.RESET_TO_VALUE : Return "Reset to"
            Case Else : Return ""
        End Select
    End Function

    Private ReadOnly Property UsesValue As Boolean
        Get
            ' True for the three actions that need a number: increment by, decrement by and reset
            ' to a value.
            Return CounterAction = COUNTER_ACTION_TYPE.INC_BY_X Or CounterAction = COUNTER_ACTION_TYPE.DEC_BY_X Or CounterAction = COUNTER_ACTION_TYPE.RESET_TO_VALUE
        End Get
    End Property

    Public Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim sb As New Text.StringBuilder
        Try
            Dim da As New clsJQuery.jqDropList("CounterAction" & sUnique, "Events", True)
            da.AddItem("", "0", CounterAction = COUNTER_ACTION_TYPE.NONE)
            ' Each number 1 to 6 is used as the enum value for its label, and the current action
            ' is marked selected.
            For i As Integer = 1 To 6
                da.AddItem(ActionText(i), i.ToString, i = CounterAction)
            Next
            sb.Append(da.Build & " counter ")
            Dim dn As New clsJQuery.jqDropList("CounterName" & sUnique, "Events", True)
            dn.AddItem("", "", CounterName = "")
            ' Counters are offered from the event manager's list; a stored name that matches none
            ' of them and is not empty leaves no item selected.
            Dim cl As clsCOUNTER() = Global_Vars2.EventManager.GetCounters
            If cl IsNot Nothing Then
                For Each c As clsCOUNTER In cl
                    If c Is Nothing Then Continue For
                    ' Selection ignores case and surrounding spaces, so a stored " Visits "
                    ' selects the counter "visits".
                    dn.AddItem(c.CounterName, c.CounterName, c.CounterName.Trim.ToLower = CounterName.Trim.ToLower)
                Next
            End If
            sb.Append(dn.Build)
            ' The value box appears only if the stored action already uses a value, so after
            ' switching to a by-X action it shows on the next build of the page.
            If UsesValue Then
                Dim tb As New clsJQuery.jqTextBox("CounterValue" & sUnique, "text", CounterActionValue.ToString, "Events", 8, True)
                sb.Append(Web_UI_Util.AddNBSP(1) & tb.Build)
            End If
        Catch ex As Exception
            ' The error is logged, and whatever HTML was built so far is returned.
            Global_Utils.WriteMon("Error", "Exception in Counter Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return sb.ToString
    End Function

    Public Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Dim sb As New Text.StringBuilder
        Try
            Dim collection As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
            For i As Integer = 0 To collection.Count - 1
                Dim key As String = collection.GetKey(i)
                If Global_Utils.StringIsNullOrEmpty(key) Then Continue For
                ' "id" is the page control's own entry, not a setting.
                If key.Trim = "id" Then Continue For
                Dim value As String = collection(key)
                If value Is Nothing Then value = ""
                value = value.Trim
                Dim EInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                If Not EInfo.Decoded Then Continue For
                ' Keys of other actions on the page are skipped, so only this action's fields are
                ' applied.
                If EInfo.TriggerORActionID <> ActionID Then Continue For
                Select Case EInfo.Name_or_ID
                    Case "CounterName"
                        ' The trimmed text is stored; an empty choice clears the name and the
                        ' action becomes unconfigured.
                        CounterName = value
                    Case "CounterAction"
                        ' A non-numeric action is ignored silently, while a bad value below
                        ' produces a message for the page.
                        If IsNumeric(value) Then CounterAction = CInt(value)
                    Case "CounterValue"
                        If IsNumeric(value) Then
                            CounterActionValue = CDbl(value)
                        Else
                            ' The old value stays in place when the text is not a number.
                            sb.Append("The counter value " & value & " is not a number.")
                        End If
                End Select
            Next
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception in Counter Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in Counter Action/Process Post UI: " & ex.Message)
        End Try
        ' Empty when every field was taken; otherwise the messages are returned run together with
        ' no separator.
        Return sb.ToString
    End Function

    Public Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim sel As String = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection")
        If Not IsConfigured() Then Return "Counter: " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No counter or counter action has been selected.)</font>"
        ' By-X and reset-to need the value in the text; INC_BY_X with a value of 2.5 on counter
        ' "visits" reads "Increment counter visits by 2.5".
        Select Case CounterAction
            Case COUNTER_ACTION_TYPE.INC_BY_X, COUNTER_ACTION_TYPE.DEC_BY_X
                Return sel & IIf(CounterAction = COUNTER_ACTION_TYPE.INC_BY_X, "Increment", "Decrement") & "</font> counter " & sel & CounterName & "</font> by " & sel & CounterActionValue.ToString & "</font>"
            Case COUNTER_ACTION_TYPE.RESET_TO_VALUE
                ' Uses "Reset" and "to" rather than ActionText's "Reset to", so the counter name
                ' can sit between them.
                Return sel & "Reset</font> counter " & sel & CounterName & "</font> to " & sel & CounterActionValue.ToString & "</font>"
            Case Else
                ' Covers INCREMENT, DECREMENT and RESET, which take no value.
                Return sel & ActionText(CounterAction) & "</font> counter " & sel & CounterName & "</font>"
        End Select
    End Function

End Class
