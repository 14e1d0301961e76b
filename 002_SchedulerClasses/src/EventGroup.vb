Imports Newtonsoft.Json

''' <summary>
''' An event group: its name, its reference and the conditions and actions that every event in
''' the group shares.
''' </summary>
<Serializable()> Public Class EventGroup
    Public Group As String = ""
    Public Ref As Integer
    ''' <summary>The version of the saved form, written beside it in the legacy database.</summary>
    <JsonIgnore()> Public ReadOnly Property Version As Double = 1
    Public GlobalActions As clsActionsInEvent
    Public GlobalConditions As clsTriggersInEvent
    <JsonIgnore()> Public EditAll As Boolean

    Public Sub New()
        GlobalActions = New clsActionsInEvent(-1)
        GlobalConditions = New clsTriggersInEvent(TriggerGroupID:=-1, GlobalCondition:=True)
    End Sub
End Class
