Imports Newtonsoft.Json

''' <summary>
''' An event: its name, type and group, its triggers in OR groups, and its action groups, each with
''' the conditions under which it runs. Saved as JSON; the group is kept by its Ref.
''' </summary>
<Serializable()> Public Class EventClass
    Public evRef As Integer
    ''' <summary>The version of the saved form, written beside it in the legacy database.</summary>
    <JsonIgnore()> Public ReadOnly Property Version As Double = 1
    Public Name As String = ""
    Public sType As String = ""
    Public Triggers As New clsTriggersInEvent
    <JsonProperty(ObjectCreationHandling:=ObjectCreationHandling.Replace)>
    Public ConditionalActions As New List(Of clsActionsInEvent) From {New clsActionsInEvent(0)}
    ''' <summary>
    ''' Actions of events imported from the legacy database; moved into ConditionalActions(0).
    ''' </summary>
    Public Actions As clsActionsInEvent
    Public UserNote As String = ""
    Public VoiceCommand As String = ""
    Public VoiceRecConfirm As Boolean
    Public IOMisc As String = ""
    Public Retrigger_Delay As Integer
    Public Last_Trigger_Time As Date
    Public PlugExtraData As HomeSeerAPI.PlugExtraData.clsPlugExtraData
    <JsonIgnore()> Public Voice_Rec_Tag As Integer
    <JsonIgnore()> Public Triggered As Boolean
    <JsonIgnore()> Public UIExpanded As Boolean
    <JsonIgnore()> Public ReassignGroupTextBoxMode As Boolean
    <JsonIgnore()> Public ReassignTypeTextBoxMode As Boolean
    <JsonProperty("Misc")> Private mvarMisc As UInteger
    <JsonProperty("GroupRef")> Private mvarGroupRef As Integer
    <NonSerialized()> Private mvarEvGroup As EventGroup

    ''' <summary>
    ''' The group of this event, looked up by its Ref in the event store.
    ''' </summary>
    <JsonIgnore()> Public ReadOnly Property EvGroup As EventGroup
        Get
            If mvarEvGroup Is Nothing AndAlso mvarGroupRef <> 0 AndAlso Global_Vars2.EventManager IsNot Nothing Then
                mvarEvGroup = Global_Vars2.EventManager.GetEvGroup(mvarGroupRef)
            End If
            Return mvarEvGroup
        End Get
    End Property

    ''' <summary>
    ''' Links the event to the stored group with this Ref.
    ''' </summary>
    <JsonIgnore()> Public WriteOnly Property SetEvGroup As Integer
        Set(value As Integer)
            mvarGroupRef = value
            mvarEvGroup = Nothing
            If Global_Vars2.EventManager IsNot Nothing Then mvarEvGroup = Global_Vars2.EventManager.GetEvGroup(value)
        End Set
    End Property

    Public WriteOnly Property PlugExtraDataSET As HomeSeerAPI.PlugExtraData.clsPlugExtraData
        Set(value As HomeSeerAPI.PlugExtraData.clsPlugExtraData)
            PlugExtraData = value
        End Set
    End Property

    Public Function MiscCheck(CheckMisc As evMISC) As Boolean
        Return (mvarMisc And CheckMisc) <> 0
    End Function

    Public Sub Misc_Set(Misc As evMISC)
        mvarMisc = mvarMisc Or Misc
    End Sub

    Public Sub Misc_Clear(Misc As evMISC)
        mvarMisc = mvarMisc And Not Misc
    End Sub

    ''' <summary>
    ''' False while the retrigger delay since the last trigger has not passed.
    ''' </summary>
    Public Function RetriggerChkOK(TimeVal As Date) As Boolean
        If Retrigger_Delay <= 0 Then Return True
        Return TimeVal.Subtract(Last_Trigger_Time).TotalSeconds >= Retrigger_Delay
    End Function

    Public ReadOnly Property HasVoiceTrigger As Boolean
        Get
            If MiscCheck(evMISC.VoiceCommand) AndAlso Not String.IsNullOrEmpty(VoiceCommand?.Trim) Then Return True
            Return Triggers.GetAllOf(TRIGGER_TYPE.TYPE_VOICE_REC).Count > 0
        End Get
    End Property

    ''' <summary>
    ''' The actions of every action group, in group order.
    ''' </summary>
    Public Function GetEventActions() As EvAct_BASE()
        Return ConditionalActions.Where(Function(g) g IsNot Nothing).SelectMany(Function(g) g.GetAll).ToArray
    End Function

    ''' <summary>
    ''' The conditions of every action group.
    ''' </summary>
    Public Function GetAllActionConditions() As EvTrig_BASE()
        Return ConditionalActions.Where(Function(g) g IsNot Nothing).SelectMany(Function(g) g.GetAllConditions).ToArray
    End Function

    ''' <summary>
    ''' The actions the event's group holds for all its events.
    ''' </summary>
    Public Function GetEventGlobalActions() As EvAct_BASE()
        If EvGroup Is Nothing OrElse EvGroup.GlobalActions Is Nothing Then Return New EvAct_BASE() {}
        Return EvGroup.GlobalActions.GetAll
    End Function

    Public Function GetAllEventActionsForSearch() As EvAct_BASE()
        Return GetEventActions.Concat(GetEventGlobalActions).ToArray
    End Function

    Public Sub ClearAllConditionalActionGroups()
        ConditionalActions = New List(Of clsActionsInEvent) From {New clsActionsInEvent(0)}
    End Sub

    ''' <summary>
    ''' Inserts an empty action group at Index; the groups from there on move down one.
    ''' </summary>
    Public Sub AddConditionalActionGroup(Index As Integer)
        ConditionalActions.Insert(Math.Max(0, Math.Min(Index, ConditionalActions.Count)), New clsActionsInEvent(0))
        RenumberConditionalActionGroups()
    End Sub

    ''' <summary>
    ''' Removes the action group at Index; an event keeps at least one (empty) group.
    ''' </summary>
    Public Sub RemoveConditionalActionGroup(Index As Integer)
        If Index < 0 OrElse Index >= ConditionalActions.Count Then Exit Sub
        ConditionalActions.RemoveAt(Index)
        If ConditionalActions.Count = 0 Then ConditionalActions.Add(New clsActionsInEvent(0))
        RenumberConditionalActionGroups()
    End Sub

    ''' <summary>
    ''' Swaps the action group at Index with the one above it (Up) or below it.
    ''' </summary>
    Public Sub MoveConditionalActionGroup(Index As Integer, Up As Boolean)
        Dim other As Integer = If(Up, Index - 1, Index + 1)
        If Index < 0 OrElse Index >= ConditionalActions.Count OrElse other < 0 OrElse other >= ConditionalActions.Count Then Exit Sub
        Dim g As clsActionsInEvent = ConditionalActions(Index)
        ConditionalActions(Index) = ConditionalActions(other)
        ConditionalActions(other) = g
        RenumberConditionalActionGroups()
    End Sub

    Private Sub RenumberConditionalActionGroups()
        For i As Integer = 0 To ConditionalActions.Count - 1
            ConditionalActions(i).GroupActionIndex = i
        Next
    End Sub

    ''' <summary>
    ''' Device actions saved before the control value was kept are matched by their label: each
    ''' gets the value of the device's control pair with that label, and is matched by value from
    ''' then on (LegacyCheck -5).
    ''' </summary>
    Public Sub PopulateDeviceActionControlValue()
        For Each da As EvACT_DEVICE In GetEventActions.OfType(Of EvACT_DEVICE)
            For Each d As EvACT_DEVICE.clsDevAction In da.DVGetAll
                If d.LegacyCheck = -5 Then Continue For
                Dim dv As DeviceClass = Global_Utils.GetDeviceByRef(d.dvRef)
                If dv Is Nothing Then Continue For
                For Each p As HomeSeerAPI.VSVGPairs.VSPair In dv.VSPairs.GetControlPairs
                    If p.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue AndAlso String.Equals(p.Status.Trim, d.ControlLabel.Trim, StringComparison.OrdinalIgnoreCase) Then
                        d.ControlValue = p.Value
                        d.LegacyCheck = -5
                        Exit For
                    End If
                Next
            Next
        Next
    End Sub
End Class
