''' <summary>
''' Action of a plug-in: the plug-in builds its form, keeps its data in mvarAI and carries it out.
''' </summary>
<Serializable()>
Public Class EvACT_PLUGIN
    Implements EvAct_BASE

    Private mvarevref As Integer
    Private mvaraction_order As Integer
    ''' <summary>
    ''' Bit flags made of evActMISC values. ACTION_CONFIGURED tracks IsConfigured, which asks the
    ''' plug-in itself when it is running.
    ''' </summary>
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    Private mvarMessage As String = ""

    ''' <summary>
    ''' Excluded from JSON. Null is stored and returned as an empty string.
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
            Return "A Plug-In Action"
        End Get
    End Property

    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' Nonzero bitwise AND means the flag is set, for example flags 3 with mask 1 give 1, so
        ' True.
        If mvar_aMisc And CheckMisc Then
            MiscCheck = True
        Else
            MiscCheck = False
        End If
    End Function

    Public Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    Public Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        mvar_aMisc = mvar_aMisc And Not Misc
    End Sub

    Public Property Misc As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(value As UInt32)
            ' Replaces every flag bit at once.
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
    ''' A zero order is omitted when written and restored as 0 when missing.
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
            Return ACTION_TYPE.ACTION_PLUGIN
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
            ' Calls into the plug-in through IsConfigured, then stores the result in the flags.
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
    ''' The plug-in's action data: TANumber is the plug-in's action number, UID the ref registered
    ''' with the event manager, DataIn the plug-in's own data.
    ''' </summary>
    Public mvarAI As HomeSeerAPI.IPlugInAPI.strTrigActInfo
    Public mvarPlugName As String = ""
    Public mvarInstance As String = ""

    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property pi_Name As String
        Get
            If mvarPlugName Is Nothing Then mvarPlugName = ""
            Return mvarPlugName
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property pi_Instance As String
        Get
            If mvarInstance Is Nothing Then mvarInstance = ""
            Return mvarInstance
        End Get
    End Property

    Private Function Plugin() As HomeSeerAPI.IPlugInAPI
        ' The object found is returned only if it implements the legacy interface; otherwise
        ' TryCast gives Nothing.
        Return TryCast(EvTrig_PLUGIN.FindPlugin(pi_Name, pi_Instance), HomeSeerAPI.IPlugInAPI)
    End Function

    ''' <summary>
    ''' A plug-in of the newer SDK, and the action data in its form.
    ''' </summary>
    Private Function SdkPlugin() As HomeSeer.PluginSdk.IPlugin
        ' Returns Nothing when the plug-in is absent or only implements the legacy interface.
        Return TryCast(EvTrig_PLUGIN.FindPlugin(pi_Name, pi_Instance), HomeSeer.PluginSdk.IPlugin)
    End Function

    Private Function SdkInfo() As HomeSeer.PluginSdk.Events.TrigActInfo
        ' A missing event ref in the stored data (below 1) is filled with this action's evRef. The
        ' stored mvarAI is changed too, not only the copy.
        If mvarAI.evRef < 1 Then mvarAI.evRef = mvarevref
        ' A new TrigActInfo is built on each call. Changes a plug-in makes to it come back only
        ' through the object ActionProcessPostUI returns.
        Return New HomeSeer.PluginSdk.Events.TrigActInfo With {.evRef = mvarAI.evRef, .UID = mvarAI.UID, .TANumber = mvarAI.TANumber, .SubTANumber = mvarAI.SubTANumber, .DataIn = mvarAI.DataIn}
    End Function

    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property IsJUIPlugin As Boolean
        Get
            Dim p As Object = EvTrig_PLUGIN.FindPlugin(pi_Name, pi_Instance)
            ' True only for a plug-in that was found but does not implement the legacy interface.
            Return p IsNot Nothing AndAlso Not TypeOf p Is HomeSeerAPI.IPlugInAPI
        End Get
    End Property

    Public Function ActionReferencesDevice(dvRef As Integer) As Boolean
        Try
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            ' The legacy interface is tried before the newer SDK. Any exception, or a plug-in that
            ' cannot be found, gives False.
            If p IsNot Nothing Then Return p.ActionReferencesDevice(mvarAI, dvRef)
            Dim sp As HomeSeer.PluginSdk.IPlugin = SdkPlugin()
            If sp IsNot Nothing Then Return sp.ActionReferencesDevice(SdkInfo, dvRef)
        Catch ex As Exception
        End Try
        Return False
    End Function

    Private Function IsConfigured() As Boolean
        ' Without a plug-in name or an action number of at least 1, the action is unconfigured and
        ' the plug-in is not asked.
        If Global_Utils.StringIsNullOrEmpty(pi_Name) Or mvarAI.TANumber < 1 Then Return False
        Try
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            If p IsNot Nothing Then Return p.ActionConfigured(mvarAI)
            Dim sp As HomeSeer.PluginSdk.IPlugin = SdkPlugin()
            If sp IsNot Nothing Then Return sp.ActionConfigured(SdkInfo)
        Catch ex As Exception
        End Try
        ' The plug-in is absent, or its check threw an exception, so the action counts as
        ' configured when stored data exists.
        Return mvarAI.DataIn IsNot Nothing
    End Function

    ''' <summary>
    ''' Carries out the action: the plug-in (legacy or newer SDK) is handed its action data.
    ''' </summary>
    Public Function Handle(voice_command As String, Phone_Line As Integer) As Boolean
        Try
            ' Unlike FormatUI and ActionReferencesDevice, the newer SDK is checked first here. An
            ' object implementing both interfaces is handled through HandleAction of the SDK.
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            Dim sp As HomeSeer.PluginSdk.IPlugin = SdkPlugin()
            If sp IsNot Nothing Then Return sp.HandleAction(SdkInfo)
            If p Is Nothing Then
                ' Neither kind of plug-in was found. The failure is logged with the event name,
                ' and False is returned.
                Global_Utils.WriteMon("Error", "The plug-in " & pi_Name & " is not running, its action in event " & Global_Utils.EventName(mvarevref) & " was not carried out.", "", 0, "HomeSeer", 0, True)
                Return False
            End If
            ' Fills in the missing event ref before the legacy plug-in receives the data.
            If mvarAI.evRef < 1 Then mvarAI.evRef = mvarevref
            Return p.HandleAction(mvarAI)
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception in the action of plug-in " & pi_Name & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try
    End Function

    Public Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Try
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            Dim sp As HomeSeer.PluginSdk.IPlugin = SdkPlugin()
            ' The SDK form is built from the action data alone; sUnique is passed only to legacy
            ' plug-ins.
            If sp IsNot Nothing Then Return sp.ActionBuildUI(SdkInfo)
            ' With no plug-in, FormatUI falls through to its "not running" text, so the editor
            ' still shows something.
            If p Is Nothing Then Return FormatUI()
            If mvarAI.evRef < 1 Then mvarAI.evRef = mvarevref
            Return p.ActionBuildUI(sUnique, mvarAI)
        Catch ex As Exception
            Return "Error building the plug-in action UI of " & pi_Name & ": " & ex.Message
        End Try
    End Function

    Public Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Try
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            Dim sp As HomeSeer.PluginSdk.IPlugin = SdkPlugin()
            If sp IsNot Nothing Then
                ' The posted string becomes a dictionary. Null keys, from entries without "=", are
                ' dropped. Repeated keys arrive as one comma-joined value, because
                ' NameValueCollection joins them.
                Dim nv As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
                Dim d As New Dictionary(Of String, String)
                For Each k As String In nv.AllKeys
                    If k IsNot Nothing Then d(k) = nv(k)
                Next
                Dim r2 As HomeSeer.PluginSdk.Events.TrigActInfo = sp.ActionProcessPostUI(d, SdkInfo)
                ' A Nothing result keeps the stored data. Otherwise DataIn and SubTANumber are
                ' always replaced, while TANumber changes only when the result carries one above
                ' 0.
                If r2 IsNot Nothing Then
                    mvarAI.DataIn = r2.DataIn
                    If r2.TANumber > 0 Then mvarAI.TANumber = r2.TANumber
                    mvarAI.SubTANumber = r2.SubTANumber
                End If
                Return ""
            End If
            If p Is Nothing Then Return "The plug-in " & pi_Name & " is not running."
            If mvarAI.evRef < 1 Then mvarAI.evRef = mvarevref
            ' The legacy plug-in receives the parsed collection and the stored data.
            Dim r As HomeSeerAPI.IPlugInAPI.strMultiReturn = p.ActionProcessPostUI(System.Web.HttpUtility.ParseQueryString(Data), mvarAI)
            ' DataIn always takes DataOut. Both action numbers change only when the returned
            ' TANumber is above 0.
            mvarAI.DataIn = r.DataOut
            If r.TrigActInfo.TANumber > 0 Then
                mvarAI.TANumber = r.TrigActInfo.TANumber
                mvarAI.SubTANumber = r.TrigActInfo.SubTANumber
            End If
            ' The plug-in's result text, with Nothing turned into an empty string; an empty string
            ' means no error.
            Return If(r.sResult, "")
        Catch ex As Exception
            Return "Error processing the plug-in action of " & pi_Name & ": " & ex.Message
        End Try
    End Function

    Public Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Try
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            ' The legacy interface is asked first, then the SDK. An exception falls through to the
            ' fallback text.
            If p IsNot Nothing Then Return p.ActionFormatUI(mvarAI)
            Dim sp As HomeSeer.PluginSdk.IPlugin = SdkPlugin()
            If sp IsNot Nothing Then Return sp.ActionFormatUI(SdkInfo)
        Catch ex As Exception
        End Try
        ' The instance is shown after a colon only when it is set. For example, name "P" and
        ' instance "2" give "P:2", while an empty instance gives just "P".
        Return "Plug-in action " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & pi_Name & IIf(pi_Instance = "", "", ":" & pi_Instance) & "</font> " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(the plug-in is not running)</font>"
    End Function

End Class
