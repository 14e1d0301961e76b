' The interface every action class implements (members: the Implements clauses of EvACT_SEND_EMAIL).
Public Interface EvAct_BASE
    Property UIMessage As String
    ReadOnly Property ActionName As String
    Function MiscCheck(CheckMisc As evActMISC) As Boolean
    Sub Misc_Set(Misc As evActMISC)
    Sub Misc_Clear(Misc As evActMISC)
    Property Misc As UInteger
    Property evRef As Integer
    Property Action_Order As Integer
    ReadOnly Property Action_Type As ACTION_TYPE
    Property ActionAdvancedMode As Boolean
    ''' <summary>
    ''' In each action shown, reading this also sets or clears ACTION_CONFIGURED in Misc.
    ''' </summary>
    ReadOnly Property ActionConfigured As Boolean
    Function BuildUI(sUnique As String) As String
    ''' <summary>
    ''' Returns error text to show to the user; an empty string means the posted values were
    ''' accepted.
    ''' </summary>
    Function ProcessPostUI(Data As String, ActionID As Integer) As String
    Function FormatUIBS() As String
    Function FormatUI() As String
End Interface
