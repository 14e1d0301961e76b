Imports Newtonsoft.Json

''' <summary>
''' One group of actions: the actions, kept in Action_Order (numbered from 1), and the conditions
''' that must hold for the group to run.
''' </summary>
<Serializable()> Public Class clsActionsInEvent
    <JsonProperty(ItemTypeNameHandling:=TypeNameHandling.Auto)>
    Public Actions As New List(Of EvAct_BASE)
    <JsonProperty(ItemTypeNameHandling:=TypeNameHandling.Auto)>
    Public Conditions As New List(Of EvTrig_BASE)
    Public GroupActionIndex As Integer
    Public Disabled As Boolean

    Public Sub New()
    End Sub

    Public Sub New(GroupActionIndex As Integer)
        Me.GroupActionIndex = GroupActionIndex
    End Sub

    ''' <summary>
    ''' An action with an Action_Order below 1 is appended and numbered after the last one; one
    ''' with an order keeps it and goes before the action that held that order.
    ''' </summary>
    Public Sub Add(Act As EvAct_BASE)
        If Act Is Nothing Then Exit Sub
        SyncLock Actions
            If Act.Action_Order < 1 Then
                Act.Action_Order = If(Actions.Count = 0, 1, Actions.Max(Function(a) a.Action_Order) + 1)
                Actions.Add(Act)
            Else
                Dim i As Integer = Actions.FindIndex(Function(a) a.Action_Order >= Act.Action_Order)
                If i < 0 Then
                    Actions.Add(Act)
                Else
                    For n As Integer = i To Actions.Count - 1
                        If Actions(n).Action_Order >= Act.Action_Order Then Actions(n).Action_Order += 1
                    Next
                    Actions.Insert(i, Act)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The action whose Action_Order is Order, or Nothing.
    ''' </summary>
    Public Function GetOne(Order As Integer) As EvAct_BASE
        SyncLock Actions
            Return Actions.FirstOrDefault(Function(a) a.Action_Order = Order)
        End SyncLock
    End Function

    Public Sub Remove(Order As Integer)
        SyncLock Actions
            Dim a As EvAct_BASE = GetOne(Order)
            If a IsNot Nothing Then Actions.Remove(a)
        End SyncLock
    End Sub

    Public Function GetAll() As EvAct_BASE()
        SyncLock Actions
            Return Actions.OrderBy(Function(a) a.Action_Order).ToArray
        End SyncLock
    End Function

    Public Function Count() As Integer
        Return Actions.Count
    End Function

    ''' <summary>
    ''' Numbers the actions in their order, starting at From (1 when From is below 1).
    ''' </summary>
    Public Sub RenumberActions(From As Integer)
        SyncLock Actions
            Dim n As Integer = If(From < 1, 1, From)
            For Each a As EvAct_BASE In GetAll()
                a.Action_Order = n
                n += 1
            Next
        End SyncLock
    End Sub

    Public Sub AddCondition(Trig As EvTrig_BASE, Index As Integer)
        If Trig Is Nothing Then Exit Sub
        SyncLock Conditions
            If Index < 0 OrElse Index >= Conditions.Count Then
                Conditions.Add(Trig)
            Else
                Conditions.Insert(Index, Trig)
            End If
        End SyncLock
    End Sub

    Public Function GetOneCondition(Index As Integer) As EvTrig_BASE
        SyncLock Conditions
            If Index < 0 OrElse Index >= Conditions.Count Then Return Nothing
            Return Conditions(Index)
        End SyncLock
    End Function

    Public Sub RemoveConditionAt(Index As Integer)
        SyncLock Conditions
            If Index >= 0 AndAlso Index < Conditions.Count Then Conditions.RemoveAt(Index)
        End SyncLock
    End Sub

    Public Function GetAllConditions() As EvTrig_BASE()
        SyncLock Conditions
            Return Conditions.ToArray
        End SyncLock
    End Function
End Class
