''' <summary>
''' Notification trigger: fires when a notification of the chosen kind (or any) is posted.
''' </summary>
<Serializable()>
Public Class EvTrig_NOTIFICATION
    Implements EvTrig_BASE

    Private mvarMessage As String = ""
    ''' <summary>
    ''' The chosen kind as a sub-trigger, 1 to 4. The sub-trigger minus one is the NOTIFICATION_TYPE
    ''' value, and 0 means nothing has been chosen.
    ''' </summary>
    Private mvarTriggerSubType As Integer
    Private mvarRef As Integer
    Private mvarCondition As Boolean
    ''' <summary>
    ''' This trigger's group number. ProcessPostUI applies only the controls whose decoded group ID
    ''' equals it.
    ''' </summary>
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Flag bits. The TRIGGER_CONFIGURED bit is refreshed by TriggerTrue through TriggerConfigured.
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
            ' The argument is ignored, so this type never acts as a condition. With HasTriggers
            ' True, it only starts events.
            Return False
        End Get
    End Property

    Public ReadOnly Property HasConditions As Boolean
        Get
            Return HasConditions(mvarTriggerSubType)
        End Get
    End Property

    Public ReadOnly Property HasTriggers() As Boolean Implements EvTrig_BASE.HasTriggers
        Get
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
            ' Four choices, one per NOTIFICATION_TYPE value. IsConfigured and BuildUI both take
            ' their range from this count.
            Return 4
        End Get
    End Property

    Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
        Get
            Return SubTriggerName(mvarTriggerSubType)
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
        Get
            Select Case iSubTrig
                Case 1 : Return "Any notification"
                Case 2 : Return "An update notification"
                Case 3 : Return "A plug-in error notification"
                Case 4 : Return "A scheduler notification"
                ' A value of 0, a negative number or any number above 4 gives an empty name.
                Case Else : Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Reading this property also sets or clears TRIGGER_CONFIGURED in the flags.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
            ' An out-of-range sub-trigger makes IsConfigured false and clears TRIGGER_CONFIGURED
            ' here.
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
            Return "A Notification is Posted..."
        End Get
    End Property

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
            Return TRIGGER_TYPE.TYPE_NOTIFICATION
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
        If (mvarTrigMISC And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
        mvarTrigMISC = mvarTrigMISC Or Misc
    End Sub

    Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
        mvarTrigMISC = mvarTrigMISC And Not (Misc)
    End Sub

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
    ''' Notification kinds; the sub-trigger is the kind plus one (sub-trigger 1 = any kind).
    ''' </summary>
    Public Class Enums
        ''' <summary>
        ''' Each value is one less than its sub-trigger: Any (0) is sub-trigger 1 and Scheduler (3)
        ''' is sub-trigger 4.
        ''' </summary>
        Public Enum NOTIFICATION_TYPE As Integer
            Any = 0
            Update = 1
            PluginErrors = 2
            Scheduler = 3
        End Enum
    End Class

    Private Function IsConfigured() As Boolean
        ' The upper bound comes from SubTriggerCount. A new choice needs that count raised and a
        ' name added in SubTriggerName, or it stays unconfigured.
        Return mvarTriggerSubType >= 1 And mvarTriggerSubType <= SubTriggerCount
    End Function

    ''' <summary>
    ''' True for any notification with sub-trigger 1, else when the notification's kind is the one
    ''' chosen.
    ''' </summary>
    Public Function TriggerTrue(ByVal NotificationType As Integer) As Boolean
        ' An unset or out-of-range sub-trigger never fires, and this read also refreshes the
        ' TRIGGER_CONFIGURED flag.
        If Not TriggerConfigured Then Return False
        ' Sub-trigger 1 maps to Any, which matches every notification whatever its type.
        If mvarTriggerSubType - 1 = Enums.NOTIFICATION_TYPE.Any Then Return True
        ' For example, sub-trigger 3 gives 2 (PluginErrors), so only a NotificationType of 2
        ' returns True. The argument is a plain Integer, so any value outside the enum matches
        ' only when Any is chosen.
        Return mvarTriggerSubType - 1 = NotificationType
    End Function

#Region "UI"
    Public Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
        ' The name ends in sUnique to keep copies apart. ProcessPostUI acts on the decoded name
        ' "NotificationType".
        Dim dd As New clsJQuery.jqDropList("NotificationType" & sUnique, "Events", True)
        For i As Integer = 1 To SubTriggerCount
            ' Marks the stored kind as the selected item; with sub-trigger 0, no item is selected.
            dd.AddItem(SubTriggerName(i), i.ToString, i = mvarTriggerSubType)
        Next
        ' No Try wraps this method, so an exception from the drop-down reaches the caller.
        Return dd.Build
    End Function

    Public Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        ' A null or empty post leaves the setting alone and reports no error.
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Try
            ' Decodes the form-encoded post into name/value pairs.
            Dim collection As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
            For i As Integer = 0 To collection.Count - 1
                Dim key As String = collection.GetKey(i)
                If Global_Utils.StringIsNullOrEmpty(key) Then Continue For
                If key.Trim = "id" Then Continue For
                Dim value As String = collection(key)
                If value Is Nothing Then value = ""
                Dim EInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                ' Keys that do not decode as event controls are skipped.
                If Not EInfo.Decoded Then Continue For
                ' Only controls of this trigger's group and of the trigger ID passed in are
                ' applied.
                If EInfo.EventTriggerGroupID <> mvarTriggerGroupID Or EInfo.TriggerORActionID <> TriggerID Then Continue For
                ' There is no range check: a number outside 1 to 4 is kept and leaves the trigger
                ' unconfigured. CInt rounds fractions, and an overflowing value throws into the
                ' Catch below.
                If EInfo.Name_or_ID = "NotificationType" And IsNumeric(value.Trim) Then mvarTriggerSubType = CInt(value.Trim)
            Next
        Catch ex As Exception
            ' A non-empty return carries the error text; an empty one means the post was applied.
            Return "Exception processing the notification trigger: " & ex.Message
        End Try
        Return ""
    End Function

    Public Function FormatUI() As String Implements EvTrig_BASE.FormatUI
        ' Checked first so an unset kind shows the error text instead of an empty name.
        If Not IsConfigured() Then Return Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No notification type has been selected.)</font>"
        ' Only the chosen kind is highlighted, followed by "is posted", for example "A scheduler
        ' notification is posted".
        Return Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & SubTriggerName(mvarTriggerSubType) & "</font> is posted"
    End Function
#End Region

End Class
