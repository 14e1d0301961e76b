''' <summary>
''' Trigger or condition of a plug-in: the plug-in builds its form, keeps its data in mvarTI and says when it is true.
''' </summary>
<Serializable()>
Public Class EvTrig_PLUGIN
    Implements EvTrig_BASE

    ''' <summary>
    ''' Text shown back on the events page. UIMessage turns Nothing into "", so readers never see
    ''' Nothing.
    ''' </summary>
    Private mvarMessage As String = ""
    Private mvarTriggerSubType As Integer
    Private mvarRef As Integer
    Private mvarCondition As Boolean
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Bit flags from evTrigMISC. Misc, Misc_Set and Misc_Clear test and change bits here, and each
    ''' read of TriggerConfigured rewrites the TRIGGER_CONFIGURED bit.
    ''' </summary>
    Private mvarTrigMISC As UInt32

    <Newtonsoft.Json.JsonIgnore()>
    Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
        Get
            ' A Nothing left in the field becomes "" before it is returned, so callers can
            ' concatenate without a check.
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
            ' The running legacy plug-in answers for the given trigger number. If no such plug-in
            ' is found, or it throws, the answer is False.
            Return PlugHasConditions(TriggerNumber)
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
            ' The sub-trigger is kept in the plug-in's own trigger data. It therefore travels with
            ' mvarTI to every plug-in call, and ProcessPostUI can replace it with the plug-in's
            ' answer.
            Return mvarTI.SubTANumber
        End Get
        Set(ByVal value As Integer)
            mvarTI.SubTANumber = value
        End Set
    End Property

    Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
        Get
            ' Counts the sub-triggers under the trigger number in mvarTI.TANumber. The count is 0
            ' when no legacy plug-in is found.
            Return PlugSubTriggerCount()
        End Get
    End Property

    Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
        Get
            Return SubTriggerName(mvarTriggerSubType)
        End Get
    End Property

    Public ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
        Get
            Return PlugSubTriggerName(iSubTrig)
        End Get
    End Property

    ''' <summary>
    ''' Reading this property also sets or clears TRIGGER_CONFIGURED in the flags.
    ''' </summary>
    Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
            ' IsConfigured may call the plug-in, so each read can cost a plug-in call. Each read
            ' also updates the flag as a side effect.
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
            Return "A Plug-In Trigger"
        End Get
    End Property

    ''' <summary>
    ''' With Json.NET, a group ID of 0 is left out of the written JSON, and 0 is filled in when the
    ''' property is missing on read.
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
            Return TRIGGER_TYPE.TYPE_PLUGIN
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
        ' The And of the flags with the mask is nonzero when any bit of the mask is set, and
        ' nonzero reads as True. For example, flags 0b0101 with mask 0b0100 give 4, which is True.
        If (mvarTrigMISC And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
        ' Or sets the mask bits and leaves every other bit as it was.
        mvarTrigMISC = mvarTrigMISC Or Misc
    End Sub

    Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
        ' And Not clears only the mask bits. For example, flags 0b0111 cleared with 0b0010 become
        ' 0b0101.
        mvarTrigMISC = mvarTrigMISC And Not (Misc)
    End Sub

    ''' <summary>
    ''' Written to JSON only when True; a missing value reads as False.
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

    ''' <summary>
    ''' Finds a running plug-in by name and instance. The host program that keeps the plug-ins sets
    ''' it; a legacy plug-in is returned as HomeSeerAPI.IPlugInAPI, a plug-in of the newer SDK as
    ''' its own object. Unset, or Nothing back, means the plug-in isn't running.
    ''' </summary>
    Public Shared PluginLookup As Func(Of String, String, Object)

    ''' <summary>
    ''' The plug-in's trigger data: TANumber is the plug-in's trigger number, SubTANumber its
    ''' sub-trigger, UID the ref registered with the event manager, DataIn the plug-in's own data.
    ''' </summary>
    Public mvarTI As HomeSeerAPI.IPlugInAPI.strTrigActInfo
    ''' <summary>
    ''' The plug-in's name and instance; mvarPlugName is the older "name:instance" form.
    ''' </summary>
    Public mvarPIName As String = ""
    Public mvarPIInstance As String = ""
    Public mvarPlugName As String = ""

    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property pi_Name As String
        Get
            ' The separate name field wins. The older "name:instance" string is used only when
            ' that field is empty.
            If Not Global_Utils.StringIsNullOrEmpty(mvarPIName) Then Return mvarPIName
            If mvarPlugName Is Nothing Then Return ""
            ' Takes the trimmed text before the first colon, so "MyPlug:2" gives "MyPlug". The
            ' instance is not read from this string; pi_Instance uses mvarPIInstance only.
            If mvarPlugName.Contains(":") Then Return mvarPlugName.Substring(0, mvarPlugName.IndexOf(":")).Trim
            Return mvarPlugName.Trim
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property pi_Instance As String
        Get
            ' Coerced to "" so that FindPlugin and FormatUI get a string rather than Nothing.
            If mvarPIInstance Is Nothing Then mvarPIInstance = ""
            Return mvarPIInstance
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property PlugTriggerType As Integer
        Get
            ' TANumber is the plug-in's trigger number, and IsConfigured requires it to be at
            ' least 1.
            Return mvarTI.TANumber
        End Get
    End Property

    Friend Shared Function FindPlugin(sName As String, sInstance As String) As Object
        ' With no lookup set, no plug-in can be found, and every plug-in call in this class falls
        ' back to its default answer.
        If PluginLookup Is Nothing Then Return Nothing
        If Global_Utils.StringIsNullOrEmpty(sName) Then Return Nothing
        Try
            ' A Nothing instance is passed as "". Any exception thrown by the lookup is treated
            ' the same as a plug-in that isn't running.
            Return PluginLookup(sName, If(sInstance, ""))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function Plugin() As HomeSeerAPI.IPlugInAPI
        ' TryCast gives Nothing for a newer-SDK object, so the legacy calls below are skipped for
        ' such plug-ins just as for a stopped one.
        Return TryCast(FindPlugin(pi_Name, pi_Instance), HomeSeerAPI.IPlugInAPI)
    End Function

    ''' <summary>
    ''' True when the plug-in runs on the newer SDK, whose trigger pages the events page builds
    ''' itself.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public ReadOnly Property IsJUIPlugin As Boolean
        Get
            Dim p As Object = FindPlugin(pi_Name, pi_Instance)
            ' A plug-in that is found but doesn't implement the legacy interface counts as newer
            ' SDK. A plug-in that isn't found gives False.
            Return p IsNot Nothing AndAlso Not TypeOf p Is HomeSeerAPI.IPlugInAPI
        End Get
    End Property

    Public Function PlugTriggerName(TriggerNumber As Integer) As String
        Try
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            ' A Nothing name from the plug-in becomes "". Exceptions are swallowed and also give
            ' "".
            If p IsNot Nothing Then Return If(p.TriggerName(TriggerNumber), "")
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Public Function TriggerReferencesDevice(dvRef As Integer) As Boolean
        Try
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            ' The plug-in gets the whole trigger data, so it can look in its own DataIn for the
            ' device ref. If it isn't found or it throws, the answer is False.
            If p IsNot Nothing Then Return p.TriggerReferencesDevice(mvarTI, dvRef)
        Catch ex As Exception
        End Try
        Return False
    End Function

    Private Function IsConfigured() As Boolean
        ' Without a plug-in name, or with a trigger number below 1, the trigger is not configured
        ' and the plug-in isn't asked.
        If Global_Utils.StringIsNullOrEmpty(pi_Name) Or mvarTI.TANumber < 1 Then Return False
        Try
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            ' A running legacy plug-in has the final say. If it throws, control falls through to
            ' the saved-data check below.
            If p IsNot Nothing Then Return p.TriggerConfigured(mvarTI)
        Catch ex As Exception
        End Try
        ' a plug-in that isn't running (or runs on the newer SDK) keeps what it last saved
        Return mvarTI.DataIn IsNot Nothing
    End Function

    ''' <summary>
    ''' The plug-in decides; as a condition it is asked whether its trigger holds now.
    ''' </summary>
    Public Function TriggerTrue(TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As Boolean
        Try
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            If p Is Nothing Then Return False
            ' An info with no event ref gets this trigger's ref, so the plug-in can tell which
            ' event is asking.
            If TrigInfo.evRef < 1 Then TrigInfo.evRef = mvarRef
            ' Exceptions from the plug-in are logged and count as False, so a failing plug-in
            ' never makes the trigger true.
            Return p.TriggerTrue(TrigInfo)
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Checking plug-in trigger of " & pi_Name & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try
    End Function

#Region "UI"
    Public Function BuildUI(sUnique As String) As String Implements EvTrig_BASE.BuildUI
        Try
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            ' With no legacy plug-in there is no form to build, so the read-only summary from
            ' FormatUI is shown instead.
            If p Is Nothing Then Return FormatUI()
            ' Fills in the event ref before the plug-in sees the data, the same way TriggerTrue
            ' and ProcessPostUI do.
            If mvarTI.evRef < 1 Then mvarTI.evRef = mvarRef
            Return p.TriggerBuildUI(sUnique, mvarTI)
        Catch ex As Exception
            Return "Error building the plug-in trigger UI of " & pi_Name & ": " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The post goes to the plug-in, which returns its new data (kept in mvarTI) and a message.
    ''' </summary>
    Public Function ProcessPostUI(Data As String, TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        ' An empty post changes nothing and returns no message.
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""
        Try
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            If p Is Nothing Then Return "The plug-in " & pi_Name & " is not running."
            If mvarTI.evRef < 1 Then mvarTI.evRef = mvarRef
            ' The post string is parsed into name/value pairs before it reaches the plug-in, which
            ' also receives the current trigger data.
            Dim r As HomeSeerAPI.IPlugInAPI.strMultiReturn = p.TriggerProcessPostUI(System.Web.HttpUtility.ParseQueryString(Data), mvarTI)
            ' The returned data always replaces DataIn, even when it is Nothing. That matters to
            ' IsConfigured, which falls back to DataIn when the plug-in isn't running.
            mvarTI.DataIn = r.DataOut
            ' If the answer's trigger number is 0 or less, the current trigger and sub-trigger are
            ' kept, so a plug-in that only updates its data doesn't reset the selection.
            If r.TrigActInfo.TANumber > 0 Then
                mvarTI.TANumber = r.TrigActInfo.TANumber
                mvarTI.SubTANumber = r.TrigActInfo.SubTANumber
            End If
            ' Returns the plug-in's message, or "" when it returns Nothing.
            Return If(r.sResult, "")
        Catch ex As Exception
            Return "Error processing the plug-in trigger of " & pi_Name & ": " & ex.Message
        End Try
    End Function

    Public Function FormatUI() As String Implements EvTrig_BASE.FormatUI
        Try
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            ' A running legacy plug-in writes its own summary. Otherwise, or when it throws, the
            ' fallback below names the plug-in and says it isn't running.
            If p IsNot Nothing Then Return p.TriggerFormatUI(mvarTI)
        Catch ex As Exception
        End Try
        ' The instance is shown after a colon only when it isn't empty, as in "MyPlug:2"; with no
        ' instance only "MyPlug" is shown.
        Return "Plug-in trigger " & Web_UI_Util.HTML_Font("", "", "event_Txt_Selection") & pi_Name & IIf(pi_Instance = "", "", ":" & pi_Instance) & "</font> " & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(the plug-in is not running)</font>"
    End Function
#End Region

    Private Function PlugHasConditions(TriggerNumber As Integer) As Boolean
        Try
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            ' False when no legacy plug-in is found or when the plug-in throws.
            If p IsNot Nothing Then Return p.HasConditions(TriggerNumber)
        Catch ex As Exception
        End Try
        Return False
    End Function

    Private Function PlugSubTriggerCount() As Integer
        Try
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            ' Counts within the plug-in's current trigger number in mvarTI. Any failure gives 0,
            ' so BuildUI-style loops over the count run zero times.
            If p IsNot Nothing Then Return p.SubTriggerCount(mvarTI.TANumber)
        Catch ex As Exception
        End Try
        Return 0
    End Function

    Private Function PlugSubTriggerName(iSubTrig As Integer) As String
        Try
            Dim p As HomeSeerAPI.IPlugInAPI = Plugin()
            ' Looks up the name under the current trigger number. Nothing from the plug-in, or a
            ' failure, gives "".
            If p IsNot Nothing Then Return If(p.SubTriggerName(mvarTI.TANumber, iSubTrig), "")
        Catch ex As Exception
        End Try
        Return ""
    End Function

End Class
