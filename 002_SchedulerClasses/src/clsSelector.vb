' Per-user filters of the device and event pages, and the view state of each device list shown (Scheduler.clsSelector).
Imports Scheduler.Classes

Namespace Global.Scheduler

Public Class clsSelector

    ''' <summary>
    ''' Which page a selector belongs to.
    ''' </summary>
    Public Enum D_or_E As Integer
        Device = 1
        Events = 2
    End Enum

    ''' <summary>
    ''' Which list of a selector a value is matched against: events use Group (Select1), EventType (Select2)
    ''' and RefersDevice (Select4); devices use Location (Select1), Location2 (Select2) and DeviceType (Select4).
    ''' </summary>
    Public Enum eSelector As Integer
        Location = 1
        Group = 1
        Location2 = 2
        EventType = 2
        DeviceType = 4
        RefersDevice = 4
    End Enum

    ''' <summary>
    ''' One user's choices. A list that is empty or holds "All" lets everything through.
    ''' </summary>
    Public Class clsSelectorData
        Public UserName As String = ""
        Public colSelect1 As New List(Of String)
        Public colSelect2 As New List(Of String)
        Public colSelect4 As New List(Of String)

        Public Sub New(UserName As String)
            Me.UserName = If(UserName, "")
            colSelect1.Add("All")
            colSelect2.Add("All")
            colSelect4.Add("All")
        End Sub

        Public Property Select1 As String()
            Get
                Return colSelect1.ToArray
            End Get
            Set(value As String())
                colSelect1 = If(value Is Nothing, New List(Of String), New List(Of String)(value))
            End Set
        End Property

        Public Property Select2 As String()
            Get
                Return colSelect2.ToArray
            End Get
            Set(value As String())
                colSelect2 = If(value Is Nothing, New List(Of String), New List(Of String)(value))
            End Set
        End Property

        Public Property Select4 As String()
            Get
                Return colSelect4.ToArray
            End Get
            Set(value As String())
                colSelect4 = If(value Is Nothing, New List(Of String), New List(Of String)(value))
            End Set
        End Property

        Public Sub Select1AddIfMissing(s As String)
            AddIfMissing(colSelect1, s)
        End Sub

        Public Sub Select2AddIfMissing(s As String)
            AddIfMissing(colSelect2, s)
        End Sub

        Private Shared Sub AddIfMissing(col As List(Of String), s As String)
            If col.Any(Function(x) String.Equals(x, s, StringComparison.OrdinalIgnoreCase)) Then Exit Sub
            col.Add(s)
        End Sub

        Friend Function SelList(sel As eSelector) As List(Of String)
            Select Case sel
                Case eSelector.Group : Return colSelect1
                Case eSelector.EventType : Return colSelect2
                Case Else : Return colSelect4
            End Select
        End Function

        ''' <summary>
        ''' True when the list lets the value through: the list is empty or holds "All" or the value (any case).
        ''' </summary>
        Public Function Matches(sel As eSelector, Value As String) As Boolean
            Dim col As List(Of String) = SelList(sel)
            If col Is Nothing OrElse col.Count = 0 Then Return True
            If Value Is Nothing Then Value = ""
            For Each s As String In col
                If s Is Nothing Then Continue For
                If s.Trim.ToLower = "all" Then Return True
                If s.Trim.ToLower = Value.Trim.ToLower Then Return True
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' The state of one device list shown in a browser: its key (posted back as ViewKey), sort and the value,
    ''' status and change time of each device row as last sent, so an update sends only the rows that changed.
    ''' </summary>
    Public Class clsViewSortStateData

        Public Class SortPair
            Public Name As String = ""
            Public Value As String = ""
        End Class

        Public Class ViewDeviceStateData
            Public Ref As Integer
            Public Value As Double
            Public sString As String = ""
            Public Last As Date
            Public InvalidValue As Boolean
        End Class

        Public DataKey As Integer
        Public LastAccessed As Date = Now
        Public DeviceSort As New SortPair
        Public bSortASC As Boolean = True
        Public SortNameDisplay As String = ""
        Public NumCols As Integer = 8
        Private mVDD As New SortedList(Of Integer, ViewDeviceStateData)

        ''' <summary>
        ''' Adds the row's state, or replaces the one of the same device.
        ''' </summary>
        Public Sub VDDAdd(vdd As ViewDeviceStateData)
            If vdd Is Nothing Then Exit Sub
            SyncLock mVDD
                mVDD(vdd.Ref) = vdd
            End SyncLock
        End Sub

        Public Sub VDDClear()
            SyncLock mVDD
                mVDD.Clear()
            End SyncLock
        End Sub

        Public Function VDDCount() As Integer
            Return mVDD.Count
        End Function

        Public Function VDDGetByIndex(index As Integer) As ViewDeviceStateData
            SyncLock mVDD
                Return mVDD.Values(index)
            End SyncLock
        End Function
    End Class

    Private mSelectors As New Dictionary(Of String, clsSelectorData)(StringComparer.OrdinalIgnoreCase)
    Private mViews As New Dictionary(Of Integer, clsViewSortStateData)
    Private mNextViewKey As Integer = 1

    Private Shared Function SelKey(UserName As String, which As D_or_E) As String
        Return CInt(which).ToString & "|" & If(UserName, "").Trim
    End Function

    ''' <summary>
    ''' The user's selector for the page, or Nothing when none was saved.
    ''' </summary>
    Public Function GetSelector(UserName As String, which As D_or_E) As clsSelectorData
        SyncLock Me
            Dim sd As clsSelectorData = Nothing
            If mSelectors.TryGetValue(SelKey(UserName, which), sd) Then Return sd
        End SyncLock
        Return Nothing
    End Function

    Public Sub Save(sd As clsSelectorData, which As D_or_E)
        If sd Is Nothing Then Exit Sub
        SyncLock Me
            mSelectors(SelKey(sd.UserName, which)) = sd
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stores a view state; one without a key gets the next one.
    ''' </summary>
    Public Sub SDAdd(VD As clsViewSortStateData)
        If VD Is Nothing Then Exit Sub
        SyncLock Me
            If VD.DataKey < 1 Then
                VD.DataKey = mNextViewKey
                mNextViewKey += 1
            End If
            VD.LastAccessed = Now
            mViews(VD.DataKey) = VD
        End SyncLock
    End Sub

    Public Function SDGet(DataKey As Integer) As clsViewSortStateData
        SyncLock Me
            Dim VD As clsViewSortStateData = Nothing
            If mViews.TryGetValue(DataKey, VD) Then Return VD
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' True when the value passes the user's selector of that page (no selector: everything passes).
    ''' </summary>
    Public Function MatchesSelector(UserName As String, which As D_or_E, sel As eSelector, Value As String, Value2 As String, API As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI) As Boolean
        Dim sd As clsSelectorData = GetSelector(UserName, which)
        If sd Is Nothing Then Return True
        Return sd.Matches(sel, Value)
    End Function

    ''' <summary>
    ''' True when the event's group, type and referenced devices pass the user's event selector.
    ''' </summary>
    Public Function MatchesSelectors(ev As EventClass, UserName As String) As Boolean
        If ev Is Nothing Then Return False
        Dim sd As clsSelectorData = GetSelector(UserName, D_or_E.Events)
        If sd Is Nothing Then Return True
        If Not sd.Matches(eSelector.Group, If(ev.EvGroup Is Nothing, "", ev.EvGroup.Group)) Then Return False
        Dim sType As String = If(ev.sType, "").Trim
        If sType = "" Then sType = "null"
        If Not sd.Matches(eSelector.EventType, sType) Then Return False
        If sd.Matches(eSelector.RefersDevice, "All") Then Return True
        For Each s As String In sd.colSelect4
            Dim dvRef As Integer
            If Not Integer.TryParse(If(s, "").Trim, dvRef) Then Continue For
            If EventRefersDevice(ev, dvRef) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when the device's locations and type pass the user's device selector.
    ''' </summary>
    Public Function MatchesSelectors(dv As DeviceClass, UserName As String) As Boolean
        If dv Is Nothing Then Return False
        Dim sd As clsSelectorData = GetSelector(UserName, D_or_E.Device)
        If sd Is Nothing Then Return True
        If Not sd.Matches(eSelector.Location, dv.HSLocation) Then Return False
        If Not sd.Matches(eSelector.Location2, dv.HSLocation2) Then Return False
        Return sd.Matches(eSelector.DeviceType, dv.HSDevice_Type_String)
    End Function

    Private Shared Function EventRefersDevice(ev As EventClass, dvRef As Integer) As Boolean
        Dim em As clsEventManager = Global_Vars2.EventManager
        If em Is Nothing Then Return False
        For Each tr As EvTrig_BASE In ev.Triggers.GetAll
            If em.CheckTriggerForDevice(tr, dvRef) Then Return True
        Next
        For Each tr As EvTrig_BASE In ev.GetAllActionConditions
            If em.CheckTriggerForDevice(tr, dvRef) Then Return True
        Next
        For Each ac As EvAct_BASE In ev.GetEventActions
            If em.CheckActionForDevice(ac, dvRef) Then Return True
        Next
        Return False
    End Function

End Class

End Namespace
