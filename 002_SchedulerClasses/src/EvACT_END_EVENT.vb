''' <summary>
''' Action that ends the event: the actions after it are not run.
''' </summary>
<Serializable()>
Public Class EvACT_END_EVENT
    Implements EvAct_BASE

    Private mvarevref As Integer
    Private mvaraction_order As Integer
    ''' <summary>
    ''' Bit flags made of evActMISC values. ActionConfigured rewrites the ACTION_CONFIGURED bit each
    ''' time it is read; the other bits change only through Misc_Set, Misc_Clear or the Misc setter.
    ''' </summary>
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    Private mvarMessage As String = ""

    ''' <summary>
    ''' The message is left out of JSON, so it is not kept across a JSON save and load. The getter
    ''' turns Nothing into an empty string, so callers never receive Nothing.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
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

    Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            Return "End this Event"
        End Get
    End Property

    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' Bitwise AND of the stored flags with the mask, where any nonzero result counts as True.
        ' Flags 5 with mask 4 give 4, so True; with mask 2 they give 0, so False.
        If mvar_aMisc And CheckMisc Then
            MiscCheck = True
        Else
            MiscCheck = False
        End If
    End Function

    Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' OR adds the bits of Misc and leaves the other bits as they were, so setting a flag twice
        ' changes nothing.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' AND with the complement removes only the bits of Misc; bits that were not set stay
        ' clear.
        mvar_aMisc = mvar_aMisc And Not Misc
    End Sub

    Public Property Misc As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(value As UInt32)
            ' Replaces the whole flag word, ACTION_CONFIGURED included, until ActionConfigured is
            ' next read.
            mvar_aMisc = value
        End Set
    End Property

    Public Property evRef As Integer Implements EvAct_BASE.evRef
        Get
            Return mvarevref
        End Get
        Set(value As Integer)
            mvarevref = value
        End Set
    End Property

    ''' <summary>
    ''' With DefaultValue 0 and IgnoreAndPopulate, an order of 0 is left out when written to JSON,
    ''' and it comes back as 0 when the property is missing on read.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
        Get
            Return mvaraction_order
        End Get
        Set(value As Integer)
            mvaraction_order = value
        End Set
    End Property

    Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_END_EVENT
        End Get
    End Property

    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return mvarActionAdvanced
        End Get
        Set(value As Boolean)
            mvarActionAdvanced = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this property also sets or clears ACTION_CONFIGURED in the flags.
    ''' </summary>
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            ' The check runs first, and its result is copied into the flags so the flag matches
            ' the value returned.
            Dim bConfigured As Boolean = IsConfigured()
            If bConfigured Then
                Me.Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Me.Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If
            Return bConfigured
        End Get
    End Property

    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        FormatUIBS = FormatUI()
    End Function

    ''' <summary>
    ''' Ends the event here: the actions after it are not run. It has no settings.
    ''' </summary>
    Private Function IsConfigured() As Boolean
        ' The action has nothing to fill in, so reading ActionConfigured always sets the flag.
        Return True
    End Function

    Public Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        ' There are no form fields, so the editor shows the same text as the summary line.
        Return FormatUI()
    End Function

    Public Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' An empty string means no error, and the posted data is not read.
        Return ""
    End Function

    Public Function FormatUI() As String Implements EvAct_BASE.FormatUI
        ' The selection font opened by HTML_Font is closed by the literal </font> inside the same
        ' string.
        Return Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & "End this event</font> (the actions after this one are not run)"
    End Function

End Class
