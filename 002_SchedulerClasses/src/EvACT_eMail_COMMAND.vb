''' <summary>
''' Email-command action, added with a received-mail trigger: carries out the commands in that mail.
''' </summary>
<Serializable()>
Public Class EvACT_eMail_COMMAND
    Implements EvAct_BASE

    Public mvarevref As Integer
    Private mvaraction_order As Integer
    ''' <summary>
    ''' Raw evActMISC bits. Because IsConfigured is always True, each read of ActionConfigured sets
    ''' ACTION_CONFIGURED here.
    ''' </summary>
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    Private mvarMessage As String = ""

    ''' <summary>
    ''' Not serialized to JSON. Null is stored as an empty string, so the getter never returns null.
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
            Return "Email Command"
        End Get
    End Property

    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' A non-zero And converts to True. For example, flags 3 with a check of 2 give 2, which is
        ' True.
        If mvar_aMisc And CheckMisc Then
            MiscCheck = True
        Else
            MiscCheck = False
        End If
    End Function

    Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' Setting a bit that is already set leaves the flags unchanged.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' For example, 3 And Not 1 = 2. Clearing a bit that is not set changes nothing.
        mvar_aMisc = mvar_aMisc And Not Misc
    End Sub

    Public Property Misc As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(value As UInt32)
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
    ''' A value of 0 is not written to JSON and is filled in as 0 when it is missing.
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
            Return ACTION_TYPE.ACTION_EMAIL_COMMAND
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
            ' IsConfigured never returns False here, so this branch always sets the flag.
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
    ''' When enabled, the commands in the mail that triggered the event are carried out.
    ''' </summary>
    Public mvarEnabled As Boolean = True

    ''' <summary>
    ''' Left out of JSON because the public field mvarEnabled is written instead, so the value is
    ''' stored only once. JSON without that field keeps the field's default of True.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property Enabled As Boolean
        Get
            Return mvarEnabled
        End Get
        Set(value As Boolean)
            mvarEnabled = value
        End Set
    End Property

    Private Function IsConfigured() As Boolean
        ' No setting is required. Even a disabled action counts as configured, and FormatUI marks
        ' it as disabled instead.
        Return True
    End Function

    Public Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        ' The ID is suffixed with sUnique, so ProcessPostUI finds it under EmailCmdEnabled for
        ' this ActionID.
        Dim cb As New clsJQuery.jqCheckBox("EmailCmdEnabled" & sUnique, "Carry out the commands in the received email", "Events", True, True)
        ' Shows the stored setting each time the UI is rebuilt.
        cb.checked = mvarEnabled
        Return cb.Build
    End Function

    Public Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' Empty data leaves mvarEnabled as it was and returns no error.
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Dim sb As New Text.StringBuilder
        Try
            Dim collection As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
            For i As Integer = 0 To collection.Count - 1
                Dim key As String = collection.GetKey(i)
                If Global_Utils.StringIsNullOrEmpty(key) Then Continue For
                If key.Trim = "id" Then Continue For
                Dim value As String = collection(key)
                If value Is Nothing Then value = ""
                value = value.Trim
                Dim EInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                If Not EInfo.Decoded Then Continue For
                ' Values posted for other actions on the same page are passed over.
                If EInfo.TriggerORActionID <> ActionID Then Continue For
                Select Case EInfo.Name_or_ID
                    Case "EmailCmdEnabled"
                        ' Only "checked" or "on", in any letter case, enable the action; any other
                        ' posted value disables it. A post without this key leaves the setting
                        ' unchanged.
                        mvarEnabled = (value.ToLower = "checked" Or value.ToLower = "on")
                End Select
            Next
        Catch ex As Exception
            ' Logged and returned, so the page can show why the change was not applied.
            Global_Utils.WriteMon("Error", "Exception in Email Command Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sb.Append("Exception in Email Command Action/Process Post UI: " & ex.Message)
        End Try
        Return sb.ToString
    End Function

    Public Function FormatUI() As String Implements EvAct_BASE.FormatUI
        ' The enabled case has no styling. The disabled case adds a marker in the error style.
        If mvarEnabled Then Return "Carry out the commands in the received email"
        Return "Carry out the commands in the received email " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(disabled)</font>"
    End Function

End Class
