''' <summary>
''' Condition that refers to the event group's global conditions: it holds when they hold.
''' </summary>
<Serializable()>
Public Class EvTrig_GLOBAL_CONDITIONS
    Implements EvTrig_BASE

    ''' <summary>
    ''' Text shown for this condition on the events page. It is left out of JSON through the
    ''' attribute on UIMessage, and both accessors turn a null into an empty string.
    ''' </summary>
    Private mvarMessage As String = ""
    Private mvarTriggerSubType As Integer
    Private mvarRef As Integer
    Private mvarCondition As Boolean
    ''' <summary>
    ''' Number of the trigger group this condition belongs to. The sibling classes' ProcessPostUI
    ''' compares it with the group decoded from posted control names.
    ''' </summary>
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Bit flags read and changed through Misc, Misc_Set and Misc_Clear. The TRIGGER_CONFIGURED bit
    ''' is rewritten on every read of TriggerConfigured.
    ''' </summary>
    Private mvarTrigMISC As UInt32

    <Newtonsoft.Json.JsonIgnore()>
    Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
        Get
            ' Repairs a null held in the field, so the getter never returns Nothing.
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

    ''' <summary>
    ''' The argument is ignored and every sub-trigger reports True. With HasTriggers False, this
    ''' type can only gate an event as a condition and never starts one.
    ''' </summary>
    Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property HasConditions As Boolean
        Get
            ' Passes the stored sub-trigger to the indexed form, which here gives True whatever it
            ' is.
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
            ' There are no sub-triggers to choose from. The Select below has only Case Else, so
            ' every index, the stored one included, names an empty string.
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

    ''' <summary>
    ''' With IgnoreAndPopulate, Json.NET leaves out a group ID of 0 when writing and fills in 0 when
    ''' the property is missing on reading.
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

    ''' <summary>
    ''' Reference of the event that owns this condition. TriggerTrue hands it to the event manager
    ''' to find the event whose group conditions are checked.
    ''' </summary>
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
        ' The bitwise And is nonzero when any bit of CheckMisc is set in the flags, and VB reads
        ' nonzero as True. For example, flags 5 with mask 4 give 4, so True; mask 2 gives 0, so
        ' False.
        If (mvarTrigMISC And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
        ' Or adds the requested bits and leaves all others as they were. Setting a bit that is
        ' already set changes nothing.
        mvarTrigMISC = mvarTrigMISC Or Misc
    End Sub

    Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
        ' And Not clears only the requested bits; for example, flags 7 cleared with 2 become 5.
        mvarTrigMISC = mvarTrigMISC And Not (Misc)
    End Sub

    ''' <summary>
    ''' Json.NET omits False when writing and restores False when the property is missing.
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

    Private Function IsConfigured() As Boolean
        ' There are no settings to check, so TriggerConfigured always reports True and sets the
        ' TRIGGER_CONFIGURED bit.
        Return True
    End Function

    ''' <summary>
    ''' True when the conditions of this event's group hold (Global_Utils.CheckGlobalConditions); an
    ''' unknown event gives False.
    ''' </summary>
    Public Function TriggerTrue(ByVal timeVal As Date) As Boolean
        ' The time is passed on unchanged, and TriggerConfigured is not consulted first.
        Return Global_Utils.CheckGlobalConditions(Global_Vars2.EventManager.GetEvent(mvarRef), timeVal)
    End Function

#Region "UI"
    Public Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
        ' There are no editable settings, so the edit view is the same fixed sentence as the
        ' summary.
        Return FormatUI()
    End Function

    Public Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        ' There is nothing to read from the post. An empty string is what the sibling classes
        ' return when a post is handled without error.
        Return ""
    End Function

    Public Function FormatUI() As String Implements EvTrig_BASE.FormatUI
        ' HTML_Font opens a font tag with the selection style, and the literal closing tag that
        ' follows ends it, so only "group conditions" is highlighted.
        Return "The " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "group conditions</font> are true"
    End Function
#End Region

End Class
