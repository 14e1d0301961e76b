''' <summary>
''' Condition that refers to the event group's global conditions: it holds when they hold.
''' </summary>
<Serializable()>
Public Class EvTrig_GLOBAL_CONDITIONS
    Implements EvTrig_BASE

    Private mvarMessage As String = ""
    Private mvarTriggerSubType As Integer
    Private mvarRef As Integer
    Private mvarCondition As Boolean
    Private mvarTriggerGroupID As Short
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
            Return True
        End Get
    End Property

    Public ReadOnly Property HasConditions As Boolean
        Get
            Return HasConditions(mvarTriggerSubType)
        End Get
    End Property

    Public ReadOnly Property HasTriggers() As Boolean Implements EvTrig_BASE.HasTriggers
        Get
            Return False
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
            Return 0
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

                Case Else : Return ""
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Reading this property also sets or clears TRIGGER_CONFIGURED in the flags.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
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
            Return "The Group Conditions are True"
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
            Return TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS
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

    Private Function IsConfigured() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The group's global conditions are an OR of AND groups: consecutive conditions with one
    ''' TriggerGroupID form a group, and the first group whose conditions all hold makes this true.
    ''' No group or no conditions gives True; a time before 2000 gives False. As when the group
    ''' itself is checked, only entries marked as conditions (of types that have conditions) are
    ''' evaluated; the others, and any that throw, count as held.
    ''' </summary>
    Public Function TriggerTrue(ByVal timeVal As Date) As Boolean
        Try
            Dim ev As EventClass = Global_Vars2.EventManager.GetEvent(mvarRef)
            If ev Is Nothing Then Return False
            If ev.EvGroup Is Nothing Then Return True
            If ev.EvGroup.GlobalConditions Is Nothing Then Return True
            Dim conds() As EvTrig_BASE = ev.EvGroup.GlobalConditions.GetAll
            If conds Is Nothing OrElse conds.Count < 1 Then Return True
            If timeVal.Date < #1/1/2000# Then Return False
            Dim group As Short = -1
            Dim holds As Boolean = False
            For Each c As EvTrig_BASE In conds
                If c Is Nothing Then Continue For
                If c.TriggerGroupID <> group Then
                    If holds Then Return True
                    group = c.TriggerGroupID
                    holds = True
                ElseIf Not holds Then
                    Continue For
                End If
                If Not ConditionHolds(c, timeVal, ev.evRef) Then holds = False
            Next
            Return holds
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Checking the group conditions of event " & mvarRef.ToString & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try
    End Function

    Private Shared Function ConditionHolds(c As EvTrig_BASE, timeVal As Date, evRef As Integer) As Boolean
        Try
            If Not c.Condition Then Return True
            Select Case c.TriggerType
                Case TRIGGER_TYPE.TYPE_PLUGIN
                    Dim p As EvTrig_PLUGIN = c
                    If Not p.HasConditions(p.PlugTriggerType) Then Return True
                    If p.evRef = -1 Then p.evRef = evRef
                    Return p.TriggerTrue(p.mvarTI)
                Case TRIGGER_TYPE.TYPE_MANUAL
                    Return True
            End Select
            If Not c.HasConditions(c.TriggerSubType) Then Return True
            Select Case c.TriggerType
                Case TRIGGER_TYPE.TYPE_TIME : Return CType(c, EvTrig_TIME).TriggerTrue(timeVal)
                Case TRIGGER_TYPE.TYPE_DATE_DAY : Return CType(c, EvTrig_DATE_DAY).TriggerTrue(timeVal)
                Case TRIGGER_TYPE.TYPE_MOON_PHASE : Return CType(c, EvTrig_MOON_PHASE).TriggerTrue(timeVal)
                Case TRIGGER_TYPE.TYPE_TIMER : Return CType(c, EvTrig_TIMER).TriggerTrue(timeVal)
                Case TRIGGER_TYPE.TYPE_COUNTER : Return CType(c, EvTrig_COUNTER).TriggerTrue()
                Case TRIGGER_TYPE.TYPE_VALUE_CHANGE
                    Dim d As EvTrig_DEVICE_VALUE = c
                    If d.AnyDevice Then Return d.TriggerTrue(d.ev_trig_dvRef, 0, 0, False, False, timeVal)
                    Dim dv As DeviceClass = Global_Lists.DeviceListSL("K" & d.ev_trig_dvRef.ToString)
                    If dv Is Nothing Then Return False
                    Return d.TriggerTrue(dv.HSRef, dv.HSdevValue, dv.NewDevValue, dv.InvalidValue, dv.NEW_InvalidValue, timeVal)
            End Select
        Catch ex As Exception
        End Try
        Return True
    End Function

#Region "UI"
    Public Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
        Return FormatUI()
    End Function

    Public Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        Return ""
    End Function

    Public Function FormatUI() As String Implements EvTrig_BASE.FormatUI
        Return "The " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "group conditions</font> are true"
    End Function
#End Region

End Class
