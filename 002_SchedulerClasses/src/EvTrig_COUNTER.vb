''' <summary>
''' Counter trigger and condition: compares the value of a named counter with a number.
''' </summary>
<Serializable()>
Public Class EvTrig_COUNTER
    Implements EvTrig_BASE

    Private mvarMessage As String = ""
    ''' <summary>
    ''' The chosen comparison, 1 to 4. It is also the index passed to SubTriggerName and the value
    ''' posted by the CounterSubType list.
    ''' </summary>
    Private mvarTriggerSubType As Integer
    Private mvarRef As Integer
    ''' <summary>
    ''' False means the item fires as a trigger; True means it is tested as a condition. TriggerTrue
    ''' treats the two differently.
    ''' </summary>
    Private mvarCondition As Boolean
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Raw evTrigMISC bits. TriggerConfigured rewrites TRIGGER_CONFIGURED in them each time it is
    ''' read.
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
            ' The answer does not depend on TriggerNumber; a counter can always be used as a
            ' condition.
            Return True
        End Get
    End Property

    Public ReadOnly Property HasConditions As Boolean
        Get
            ' Passes the stored subtype to the overload, so it also returns True.
            Return HasConditions(mvarTriggerSubType)
        End Get
    End Property

    Public ReadOnly Property HasTriggers() As Boolean Implements EvTrig_BASE.HasTriggers
        Get
            ' A counter can always be used as a trigger as well.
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
            ' Four comparisons, matching the cases in SubTriggerName, TriggerTrue and FormatUI.
            ' BuildUI lists 1 up to this count.
            Return 4
        End Get
    End Property

    Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
        Get
            ' Uses the stored subtype. A subtype of 0 gives an empty name.
            Return SubTriggerName(mvarTriggerSubType)
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
        Get
            ' Case Else covers 0 and any number above 4.
            Select Case iSubTrig
                Case 1 : Return "Has a value equal to"
                Case 2 : Return "Has a value greater than"
                Case 3 : Return "Has a value less than"
                Case 4 : Return "Has a value not equal to"
                Case Else : Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Reading this property also sets or clears TRIGGER_CONFIGURED in the flags.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
            ' TriggerTrue reads this property, so each evaluation also refreshes the configured
            ' flag.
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
            Return "A Counter's Value is..."
        End Get
    End Property

    ''' <summary>
    ''' A group ID of 0 is left out of JSON and restored as 0 when it is missing. ProcessPostUI uses
    ''' this value to filter the posted keys.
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
            Return TRIGGER_TYPE.TYPE_COUNTER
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
        ' A non-zero And result converts to True. For example, flags 6 with a check of 2 give 2,
        ' which is True.
        If (mvarTrigMISC And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
        ' Or adds the bits without disturbing the others.
        mvarTrigMISC = mvarTrigMISC Or Misc
    End Sub

    Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
        ' Clears only the named bits. For example, 6 And Not 2 = 4.
        mvarTrigMISC = mvarTrigMISC And Not (Misc)
    End Sub

    ''' <summary>
    ''' False is omitted when written to JSON and restored as False when it is absent.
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
    ''' The public field carries the name in JSON, while CounterName is ignored there, so the name
    ''' is stored once.
    ''' </summary>
    Public mvarCounterName As String = ""
    ''' <summary>
    ''' Compared exactly in subtypes 1 and 4, so 2.5 equals only 2.5. Written to JSON as a public
    ''' field.
    ''' </summary>
    Public Value_Trigger As Double = 0

    <Newtonsoft.Json.JsonIgnore()>
    Public Property CounterName As String
        Get
            If mvarCounterName Is Nothing Then mvarCounterName = ""
            Return mvarCounterName
        End Get
        Set(value As String)
            If value Is Nothing Then value = ""
            mvarCounterName = value
        End Set
    End Property

    Private Function IsConfigured() As Boolean
        ' Needs a non-blank name and a subtype from 1 to 4. For example, the name C with subtype 0
        ' is not configured.
        If Global_Utils.StringIsNullOrEmpty(CounterName) Then Return False
        Return mvarTriggerSubType >= 1 And mvarTriggerSubType <= 4
    End Function

    ''' <summary>
    ''' The named counter's value compared with Value_Trigger: 1 equal, 2 greater, 3 less, 4 not
    ''' equal. As a trigger it also needs the counter to have just been set (New_Value_Set). A
    ''' missing counter never holds.
    ''' </summary>
    Public Function TriggerTrue() As Boolean
        Try
            ' Once this passes, the subtype is 1 to 4, so the Select below always finds a case.
            If Not TriggerConfigured Then Return False
            ' The counter is looked up by name each time the check runs.
            Dim C As clsCOUNTER = Global_Vars2.EventManager.CounterGet(CounterName)
            If C Is Nothing Then Return False
            ' For example, with counter value 5, Value_Trigger 3 and subtype 2: as a condition
            ' this holds at any time, but as a trigger it holds only while New_Value_Set is True.
            If Not mvarCondition AndAlso Not C.New_Value_Set Then Return False
            Select Case mvarTriggerSubType
                Case 1 : Return C.Value = Value_Trigger
                Case 2 : Return C.Value > Value_Trigger
                Case 3 : Return C.Value < Value_Trigger
                Case 4 : Return C.Value <> Value_Trigger
            End Select
        Catch ex As Exception
            ' Any exception is logged with the counter name, and the check then falls through to
            ' False.
            Global_Utils.WriteMon("Error", "Checking counter trigger for " & CounterName & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return False
    End Function

#Region "UI"
    Public Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
        Dim sb As New Text.StringBuilder
        Try
            Dim dn As New clsJQuery.jqDropList("CounterName" & sUnique, "Events", True)
            ' The blank item is selected when no counter has been chosen yet.
            dn.AddItem("", "", CounterName = "")
            ' Counters are read from the event manager each time the UI is built. A null array
            ' leaves only the blank item, and null entries are skipped.
            Dim cl As clsCOUNTER() = Global_Vars2.EventManager.GetCounters
            If cl IsNot Nothing Then
                For Each c As clsCOUNTER In cl
                    If c Is Nothing Then Continue For
                    ' Case and surrounding spaces are ignored, so a stored "a " selects the
                    ' counter "A".
                    dn.AddItem(c.CounterName, c.CounterName, c.CounterName.Trim.ToLower = CounterName.Trim.ToLower)
                Next
            End If
            sb.Append("Counter: " & dn.Build)
            Dim dd As New clsJQuery.jqDropList("CounterSubType" & sUnique, "Events", True)
            For i As Integer = 1 To SubTriggerCount
                ' Each item posts its number. For example, "Has a value less than" posts 3.
                dd.AddItem(SubTriggerName(i), i.ToString, i = mvarTriggerSubType)
            Next
            sb.Append(Web_UI_Util.AddNBSP(1) & dd.Build)
            ' The box starts with Value_Trigger as text and has a width of 8.
            Dim tb As New clsJQuery.jqTextBox("CounterValue" & sUnique, "text", Value_Trigger.ToString, "Events", 8, True)
            sb.Append(Web_UI_Util.AddNBSP(1) & tb.Build)
        Catch ex As Exception
            ' The HTML built before the exception is still returned.
            Global_Utils.WriteMon("Error", "Exception building counter trigger UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return sb.ToString
    End Function

    Public Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        ' Empty data changes nothing and reports no error.
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Dim sb As New Text.StringBuilder
        Try
            Dim collection As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
            For i As Integer = 0 To collection.Count - 1
                Dim key As String = collection.GetKey(i)
                If Global_Utils.StringIsNullOrEmpty(key) Then Continue For
                If key.Trim = "id" Then Continue For
                Dim value As String = collection(key)
                If value Is Nothing Then value = ""
                value = value.Trim
                Dim EInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                If Not EInfo.Decoded Then Continue For
                ' The key must match both the trigger group and the trigger ID. A control from
                ' another group with the same trigger number is skipped.
                If EInfo.EventTriggerGroupID <> mvarTriggerGroupID Or EInfo.TriggerORActionID <> TriggerID Then Continue For
                Select Case EInfo.Name_or_ID
                    Case "CounterName"
                        CounterName = value
                    Case "CounterSubType"
                        ' Only numeric text is applied. The number is not range-checked here;
                        ' IsConfigured rejects anything outside 1 to 4.
                        If IsNumeric(value) Then mvarTriggerSubType = CInt(value)
                    Case "CounterValue"
                        ' IsNumeric is checked before CDbl. For example, "12.5" stores 12.5, while
                        ' "abc" keeps the old value and returns a message.
                        If IsNumeric(value) Then
                            Value_Trigger = CDbl(value)
                        Else
                            sb.Append("The counter value " & value & " is not a number.")
                        End If
                End Select
            Next
        Catch ex As Exception
            ' The exception text is returned to the caller. Values set before the exception keep
            ' their new values.
            sb.Append("Exception processing the counter trigger: " & ex.Message)
        End Try
        Return sb.ToString
    End Function

    Public Function FormatUI() As String Implements EvTrig_BASE.FormatUI
        Dim sel As String = Web_UI_Util.HTML_Font("", "", "event_Txt_Selection")
        ' A missing counter name is reported before anything else, whatever the subtype.
        If Global_Utils.StringIsNullOrEmpty(CounterName) Then Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No counter has been selected.)</font>"
        Dim s As String = "Counter " & sel & CounterName & "</font> "
        Dim v As String = sel & Value_Trigger.ToString & "</font>"
        Select Case mvarTriggerSubType
            Case 1 : Return s & "has a value equal to " & v
            Case 2 : Return s & "has a value greater than " & v
            Case 3 : Return s & "has a value less than " & v
            Case 4 : Return s & "has a value not equal to " & v
            ' A subtype outside 1 to 4 still shows the counter name, followed by an error note.
            Case Else : Return s & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No counter option has been selected.)</font>"
        End Select
    End Function
#End Region

End Class
