Imports Newtonsoft.Json

''' <summary>
''' The triggers of an event (or the conditions of a group) in OR groups. A trigger belongs to the
''' group its TriggerGroupID names; the first trigger of a group is its main trigger and the rest
''' are its AND conditions. Groups are numbered from 0 and may have gaps.
''' </summary>
<Serializable()> Public Class clsTriggersInEvent
    <JsonProperty(ItemTypeNameHandling:=TypeNameHandling.Auto)>
    Public Items As New List(Of EvTrig_BASE)
    Public Ref As Integer
    Public GlobalCondition As Boolean

    Public Sub New()
    End Sub

    Public Sub New(TriggerGroupID As Integer, Optional GlobalCondition As Boolean = False)
        Ref = TriggerGroupID
        Me.GlobalCondition = GlobalCondition
    End Sub

    Private Function InGroup(Group As Integer) As List(Of EvTrig_BASE)
        SyncLock Items
            Return Items.Where(Function(t) t IsNot Nothing AndAlso t.TriggerGroupID = Group).ToList
        End SyncLock
    End Function

    ''' <summary>
    ''' Adds Trig to the group its TriggerGroupID names, at position Index in that group (0 makes it
    ''' the main trigger); an Index below 0 or past the end appends it. One that goes after the
    ''' group's main trigger is marked as a condition.
    ''' </summary>
    Public Sub Add(Trig As EvTrig_BASE, Optional Index As Integer = -1)
        If Trig Is Nothing Then Exit Sub
        If Trig.TriggerGroupID < 0 Then Trig.TriggerGroupID = 0
        SyncLock Items
            Dim grp As List(Of EvTrig_BASE) = InGroup(Trig.TriggerGroupID)
            If Index <> 0 AndAlso grp.Count > 0 Then Trig.Condition = True
            If Index < 0 OrElse Index >= grp.Count Then
                Items.Add(Trig)
            Else
                Items.Insert(Items.IndexOf(grp(Index)), Trig)
            End If
        End SyncLock
    End Sub

    Public Function GetOne(Index As Integer, Group As Integer) As EvTrig_BASE
        Dim grp As List(Of EvTrig_BASE) = InGroup(Group)
        If Index < 0 OrElse Index >= grp.Count Then Return Nothing
        Return grp(Index)
    End Function

    Public Sub RemoveAt(Index As Integer, Group As Integer)
        SyncLock Items
            Dim t As EvTrig_BASE = GetOne(Index, Group)
            If t IsNot Nothing Then Items.Remove(t)
        End SyncLock
    End Sub

    Public Function Count() As Integer
        Return Items.Count
    End Function

    Public Function CountInGroup(Group As Integer) As Integer
        Return InGroup(Group).Count
    End Function

    ''' <summary>
    ''' Number of group numbers in use, counting empty groups below the highest one.
    ''' </summary>
    Public Function GroupCount() As Integer
        SyncLock Items
            If Items.Count = 0 Then Return 0
            Return Items.Max(Function(t) CInt(t.TriggerGroupID)) + 1
        End SyncLock
    End Function

    ''' <summary>
    ''' The lowest group number that holds no trigger.
    ''' </summary>
    Public Function GetNextEmptyGroup() As Integer
        Dim g As Integer = 0
        Do While CountInGroup(g) > 0
            g += 1
        Loop
        Return g
    End Function

    Public Function GetAll() As EvTrig_BASE()
        SyncLock Items
            Return Items.OrderBy(Function(t) t.TriggerGroupID).ToArray
        End SyncLock
    End Function

    Public Function GetAllMains() As EvTrig_BASE()
        Dim r As New List(Of EvTrig_BASE)
        For g As Integer = 0 To GroupCount() - 1
            Dim t As EvTrig_BASE = GetOne(0, g)
            If t IsNot Nothing Then r.Add(t)
        Next
        Return r.ToArray
    End Function

    Public Function GetAllButMain(Group As Integer) As EvTrig_BASE()
        Return InGroup(Group).Skip(1).ToArray
    End Function

    Public Function GetAllOf(TT As TRIGGER_TYPE) As List(Of EvTrig_BASE)
        SyncLock Items
            Return Items.Where(Function(t) t IsNot Nothing AndAlso t.TriggerType = TT).ToList
        End SyncLock
    End Function
End Class
