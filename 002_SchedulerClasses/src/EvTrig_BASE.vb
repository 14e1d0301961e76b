' The interface every trigger and condition class implements (members: the Implements clauses of EvTrig_EMAIL).
Public Interface EvTrig_BASE
    Property UIMessage As String
    ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean
    ReadOnly Property HasTriggers As Boolean
    Property TriggerSubType As Integer
    ReadOnly Property SubTriggerCount As Integer
    ReadOnly Property SubTriggerName As String
    ''' <summary>
    ''' Index form; the parameterless SubTriggerName uses TriggerSubType.
    ''' </summary>
    ReadOnly Property SubTriggerName(iSubTrig As Integer) As String
    ReadOnly Property TriggerConfigured As Boolean
    ReadOnly Property TriggerName As String
    Property TriggerGroupID As Short
    Property evRef As Integer
    ReadOnly Property TriggerType As TRIGGER_TYPE
    Property iTrigMisc As UInteger
    ''' <summary>
    ''' Tests flags, as MiscCheck does for actions. In EvTrig_COUNTER, any shared bit gives True.
    ''' </summary>
    Function Misc(CheckMisc As evTrigMISC) As Boolean
    Sub Misc_Set(Misc As evTrigMISC)
    Sub Misc_Clear(Misc As evTrigMISC)
    Function BuildUI(sUnique As String) As String
    Function ProcessPostUI(Data As String, TriggerID As Integer) As String
    Function FormatUI() As String
    ''' <summary>
    ''' In EvTrig_COUNTER, True evaluates the item as a condition, so it no longer needs a freshly
    ''' set counter value.
    ''' </summary>
    Property Condition As Boolean
End Interface
