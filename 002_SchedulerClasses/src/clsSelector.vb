' Per-user selection of the event groups and types a user sees (Scheduler.clsSelector).
Imports Scheduler.Classes

Namespace Global.Scheduler

Public Class clsSelector

    ''' <summary>
    ''' The groups and event types each user has chosen (lowercase); a user with no choice sees all.
    ''' </summary>
    Private mEventGroups As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private mEventTypes As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

    Public Sub SetEventSelection(UserName As String, Groups As IEnumerable(Of String), Types As IEnumerable(Of String))
        SyncLock Me
            mEventGroups(UserName) = If(Groups Is Nothing, Nothing, Groups.Select(Function(s) s.Trim.ToLower).ToList)
            mEventTypes(UserName) = If(Types Is Nothing, Nothing, Types.Select(Function(s) s.Trim.ToLower).ToList)
        End SyncLock
    End Sub

    ''' <summary>
    ''' True when the event's group and type are among those the user has chosen.
    ''' </summary>
    Public Function MatchesSelectors(ev As EventClass, UserName As String) As Boolean
        If ev Is Nothing Then Return False
        If UserName Is Nothing Then Return True
        SyncLock Me
            Dim l As List(Of String) = Nothing
            If mEventGroups.TryGetValue(UserName, l) AndAlso l IsNot Nothing Then
                If ev.EvGroup Is Nothing OrElse Not l.Contains(If(ev.EvGroup.Group, "").Trim.ToLower) Then Return False
            End If
            If mEventTypes.TryGetValue(UserName, l) AndAlso l IsNot Nothing Then
                If Not l.Contains(If(ev.sType, "").Trim.ToLower) Then Return False
            End If
        End SyncLock
        Return True
    End Function

End Class

End Namespace
