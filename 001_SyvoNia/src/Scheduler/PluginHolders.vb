' Holders of the connected plugins: one per plugin process (or in-process plugin), legacy API (PluginHolder) or plugin SDK (ModernPluginHolder).
Imports HomeSeerAPI
Imports HSCF.Communication.ScsServices.Service

Namespace Scheduler
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public MustInherit Class AbstractPluginHolder

    ''' <summary>
    ''' PluginName and InstanceName together identify a holder. PluginUtil's lookups compare both
    ''' case-insensitively, and an empty InstanceName stands for a plugin run without instances.
    ''' </summary>
    Public PluginName As String = ""
    Public InstanceName As String = ""
    ''' <summary>
    ''' GetPluginHolderByID matches this case-insensitively, first among running holders and then
    ''' among pending ones, so the same id in both lists resolves to the running one.
    ''' </summary>
    Public PluginId As String = ""
    Public sPortNumber As String = ""
    Public ipaddress As String = ""
    ''' <summary>
    ''' This is the HSCF connection of a remote plugin. HasNoInterface treats any state other than
    ''' Connected as gone. When client is Nothing, only the plugin object is tested.
    ''' </summary>
    Public client As IScsServiceClient
    ''' <summary>
    ''' Neither holder class below reads or changes these flags. They are plain shared state for the
    ''' code that manages the holders.
    ''' </summary>
    Public IsWaitingToConnect As Boolean
    Public IsShuttingDown As Boolean
    Public IsRemotePlugin As Boolean
    Public NoSetIO As Boolean
    Public NoSetIOCounter As Integer

    ''' <summary>The plugin object the holder calls (a remote proxy or an in-process object).</summary>
    Public MustOverride Function GetInterface() As Object
    ''' <summary>
    ''' After this call, GetInterface returns Nothing and HasNoInterface is True, whatever the
    ''' client state. The overrides below call the object without checking it, so they fail once it
    ''' is cleared.
    ''' </summary>
    Public MustOverride Sub ClearInterface()

    ''' <summary>True when the plugin went away: no object, or its connection has closed.</summary>
    Public ReadOnly Property HasNoInterface As Boolean
        Get
            ' This test comes first, so a holder whose object was cleared counts as gone even
            ' while its connection still reads Connected.
            If GetInterface() Is Nothing Then Return True
            ' A holder without a client, such as an in-process plugin, skips this test. Its held
            ' object alone keeps it counted as present.
            If client IsNot Nothing AndAlso client.CommunicationState <> HSCF.Communication.Scs.Communication.CommunicationStates.Connected Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' From here on are the operations the host calls on any plugin. Each subclass maps them onto
    ''' its own API, converting arguments and results where the two APIs differ.
    ''' </summary>
    Public MustOverride Function Name() As String
    Public MustOverride Function AccessLevel() As Integer
    ''' <summary>
    ''' The result is an error text, where empty means success. ModernPluginHolder turns its Boolean
    ''' result into this form.
    ''' </summary>
    Public MustOverride Function InitIO(ByVal port As String) As String
    Public MustOverride Sub ShutdownIO()
    ''' <summary>
    ''' The result is always the legacy status structure. ModernPluginHolder builds it from the
    ''' SDK's status check.
    ''' </summary>
    Public MustOverride Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus
    Public MustOverride Function PollDevice(ByVal dvref As Integer) As IPlugInAPI.PollResultInfo
    ''' <summary>
    ''' This takes the legacy control list. ModernPluginHolder converts each entry into an SDK
    ''' ControlEvent before sending.
    ''' </summary>
    Public MustOverride Sub SetIOMulti(ByVal colSend As List(Of CAPI.CAPIControl))
    ''' <summary>
    ''' The event number is an Integer here. Each subclass casts it by value to its own API's event
    ''' enum, so the host's numbers must match both enums.
    ''' </summary>
    Public MustOverride Sub HSEvent(ByVal EventType As Integer, ByVal parms() As Object)
    Public MustOverride Function PluginFunction(ByVal proc As String, ByVal parms() As Object) As Object
    Public MustOverride Function PluginPropertyGet(ByVal prop As String, ByVal parms() As Object) As Object
    Public MustOverride Sub PluginPropertySet(ByVal prop As String, ByVal value As Object)
    Public MustOverride Function SupportsConfigDevice() As Boolean
    Public MustOverride Function SupportsConfigDeviceAll() As Boolean
    Public MustOverride Function HasJuiDeviceConfigPage(ByVal dvref As Integer) As Boolean
    Public MustOverride Function ActionCount() As Integer
    Public MustOverride Function ActionName(ByVal ActionNumber As Integer) As String

    ' Members only the legacy API has; a plugin SDK holder answers with "none".
    Public Overridable Function SupportsMultipleInstances() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Neither PluginHolder nor ModernPluginHolder overrides this, so both return False.
    ''' </summary>
    Public Overridable Function SupportsMultipleInstancesSingleEXE() As Boolean
        Return False
    End Function
    Public Overridable Function SupportsAddDevice() As Boolean
        Return False
    End Function
    Public Overridable Function ConfigDevice(ByVal dvref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String
        Return ""
    End Function
    ''' <summary>
    ''' This is the default answer for a holder without legacy device pages. It reports the post as
    ''' finished without the plugin seeing the data.
    ''' </summary>
    Public Overridable Function ConfigDevicePost(ByVal dvref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn
        Return Enums.ConfigDevicePostReturn.DoneAndCancel
    End Function
    Public Overridable Function HasTriggers() As Boolean
        Return False
    End Function
    Public Overridable Function TriggerCount() As Integer
        Return 0
    End Function
    Public Overridable Function TriggerName(ByVal TriggerNumber As Integer) As String
        Return ""
    End Function
    Public Overridable Function SubTriggerCount(ByVal TriggerNumber As Integer) As Integer
        Return 0
    End Function
    Public Overridable Function SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String
        Return ""
    End Function
    Public Overridable Function HasConditions(ByVal TriggerNumber As Integer) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' By default, a plugin reports plain I/O capability only (CA_IO). Only PluginHolder asks its
    ''' plugin for the real value.
    ''' </summary>
    Public Overridable Function LoadCapabilities() As Integer
        Return Enums.eCapabilities.CA_IO
    End Function
    Public Overridable Function RaisesGenericCallbacks() As Boolean
        Return False
    End Function
    Public Overridable Sub SpeakIn(ByVal device As Integer, ByVal txt As String, ByVal w As Boolean, ByVal host As String)
        ' A plugin that cannot speak raises an exception instead of dropping the text, so the
        ' caller sees the failure and the plugin's name in the message.
        Throw New NotSupportedException("Plugin " & PluginName & " does not speak")
    End Sub
End Class

''' <summary>A plugin of the legacy API (remote over HSCF, or in-process like the touch server's plugin).</summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class PluginHolder
    Inherits AbstractPluginHolder

    ''' <summary>
    ''' This is either a remote proxy or an in-process object. It is typed Object so that the three
    ''' members the legacy interface lacks can be reached by late binding.
    ''' </summary>
    Public obj_ref As Object

    ''' <summary>
    ''' The cast is done again on every call. An object that does not implement IAllRemoteAPI throws
    ''' InvalidCastException in each member that goes through api. The three late-bound members
    ''' still work by name.
    ''' </summary>
    Private ReadOnly Property api As IAllRemoteAPI
        Get
            Return CType(obj_ref, IAllRemoteAPI)
        End Get
    End Property

    Public Overrides Function GetInterface() As Object
        Return obj_ref
    End Function
    Public Overrides Sub ClearInterface()
        obj_ref = Nothing
    End Sub
    Public Overrides Function Name() As String
        Return api.Name
    End Function
    Public Overrides Function AccessLevel() As Integer
        Return api.AccessLevel
    End Function
    Public Overrides Function InitIO(ByVal port As String) As String
        Return api.InitIO(port)
    End Function
    Public Overrides Sub ShutdownIO()
        api.ShutdownIO()
    End Sub
    Public Overrides Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus
        Return api.InterfaceStatus
    End Function
    Public Overrides Function PollDevice(ByVal dvref As Integer) As IPlugInAPI.PollResultInfo
        Return api.PollDevice(dvref)
    End Function
    Public Overrides Sub SetIOMulti(ByVal colSend As List(Of CAPI.CAPIControl))
        api.SetIOMulti(colSend)
    End Sub
    Public Overrides Sub HSEvent(ByVal EventType As Integer, ByVal parms() As Object)
        ' The integer is cast by value to the legacy event enum. For example, the host's event
        ' number 4 arrives as the enum member whose value is 4.
        api.HSEvent(CType(EventType, Enums.HSEvent), parms)
    End Sub
    ' The legacy interface does not carry these three: they reach the object by name (the touch server's plugin has them).
    Public Overrides Function PluginFunction(ByVal proc As String, ByVal parms() As Object) As Object
        ' These calls compile only because late binding is allowed. A member the object lacks
        ' fails at run time with MissingMemberException, not at build time.
        Return obj_ref.PluginFunction(proc, parms)
    End Function
    Public Overrides Function PluginPropertyGet(ByVal prop As String, ByVal parms() As Object) As Object
        Return obj_ref.PluginPropertyGet(prop, parms)
    End Function
    Public Overrides Sub PluginPropertySet(ByVal prop As String, ByVal value As Object)
        obj_ref.PluginPropertySet(prop, value)
    End Sub
    Public Overrides Function SupportsConfigDevice() As Boolean
        Return api.SupportsConfigDevice
    End Function
    Public Overrides Function SupportsConfigDeviceAll() As Boolean
        Return api.SupportsConfigDeviceAll
    End Function
    ''' <summary>
    ''' Legacy plugins are never asked here. Their device pages go through ConfigDevice and
    ''' ConfigDevicePost instead.
    ''' </summary>
    Public Overrides Function HasJuiDeviceConfigPage(ByVal dvref As Integer) As Boolean
        Return False
    End Function
    Public Overrides Function ActionCount() As Integer
        Return api.ActionCount
    End Function
    Public Overrides Function ActionName(ByVal ActionNumber As Integer) As String
        Return api.ActionName(ActionNumber)
    End Function
    Public Overrides Function SupportsMultipleInstances() As Boolean
        Return api.SupportsMultipleInstances
    End Function
    Public Overrides Function SupportsAddDevice() As Boolean
        Return api.SupportsAddDevice
    End Function
    Public Overrides Function ConfigDevice(ByVal dvref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String
        Return api.ConfigDevice(dvref, user, userRights, newDevice)
    End Function
    Public Overrides Function ConfigDevicePost(ByVal dvref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn
        Return api.ConfigDevicePost(dvref, data, user, userRights)
    End Function
    Public Overrides Function HasTriggers() As Boolean
        Return api.HasTriggers
    End Function
    Public Overrides Function TriggerCount() As Integer
        Return api.TriggerCount
    End Function
    Public Overrides Function TriggerName(ByVal TriggerNumber As Integer) As String
        Return api.TriggerName(TriggerNumber)
    End Function
    Public Overrides Function SubTriggerCount(ByVal TriggerNumber As Integer) As Integer
        Return api.SubTriggerCount(TriggerNumber)
    End Function
    Public Overrides Function SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String
        Return api.SubTriggerName(TriggerNumber, SubTriggerNumber)
    End Function
    Public Overrides Function HasConditions(ByVal TriggerNumber As Integer) As Boolean
        Return api.HasConditions(TriggerNumber)
    End Function
    Public Overrides Function LoadCapabilities() As Integer
        ' The legacy property is named Capabilities. Its value replaces the base default of CA_IO.
        Return api.Capabilities
    End Function
    Public Overrides Function RaisesGenericCallbacks() As Boolean
        Return api.RaisesGenericCallbacks
    End Function
    Public Overrides Sub SpeakIn(ByVal device As Integer, ByVal txt As String, ByVal w As Boolean, ByVal host As String)
        api.SpeakIn(device, txt, w, host)
    End Sub
End Class

''' <summary>A plugin of the plugin SDK, connected over HSCF.</summary>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class ModernPluginHolder
    Inherits AbstractPluginHolder

    ''' <summary>
    ''' This is the SDK proxy for the plugin. Every override of this class calls it directly, so it
    ''' must be set before any of them run.
    ''' </summary>
    Public PluginInterface As HomeSeer.PluginSdk.IPlugin
    ' The Jui pages last sent to the browser, to compare a posted change with.
    Public SettingsCollectionCache As HomeSeer.Jui.Views.SettingsCollection
    ''' <summary>
    ''' The cache is keyed by device reference. Nothing in this class adds or removes entries, so
    ''' its size is whatever the page code leaves in it.
    ''' </summary>
    Public DeviceConfigPageCache As New Dictionary(Of Integer, HomeSeer.Jui.Views.Page)

    Public Overrides Function GetInterface() As Object
        Return PluginInterface
    End Function
    Public Overrides Sub ClearInterface()
        PluginInterface = Nothing
    End Sub
    Public Overrides Function Name() As String
        Return PluginInterface.Name
    End Function
    Public Overrides Function AccessLevel() As Integer
        Return PluginInterface.AccessLevel
    End Function
    Public Overrides Function InitIO(ByVal port As String) As String
        ' The SDK's InitIO takes no port, so port is not used. True maps to the empty success
        ' text; False maps to a message naming the plugin.
        If PluginInterface.InitIO() Then Return ""
        Return "Plugin " & PluginName & " failed to start"
    End Function
    Public Overrides Sub ShutdownIO()
        PluginInterface.ShutdownIO()
    End Sub
    Public Overrides Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus
        ' OnStatusCheck is called every time; the result is not cached.
        Dim st As HomeSeer.PluginSdk.PluginStatus = PluginInterface.OnStatusCheck()
        Dim ret As New IPlugInAPI.strInterfaceStatus
        ' The status is converted through its integer value, so the two enums must share their
        ' numbering. An SDK status of 2 becomes the legacy status of value 2.
        ret.intStatus = CType(CInt(st.Status), IPlugInAPI.enumInterfaceStatus)
        ret.sStatus = st.StatusText
        Return ret
    End Function
    Public Overrides Function PollDevice(ByVal dvref As Integer) As IPlugInAPI.PollResultInfo
        Dim ret As New IPlugInAPI.PollResultInfo
        ' Ok maps to Success and NotFound maps to NotFound. Every other response, including values
        ' added to the SDK later, is reported as Error.
        Select Case PluginInterface.UpdateStatusNow(dvref)
            Case HomeSeer.PluginSdk.Devices.EPollResponse.Ok
                ret.Result = IPlugInAPI.enumPollResult.Success
            Case HomeSeer.PluginSdk.Devices.EPollResponse.NotFound
                ret.Result = IPlugInAPI.enumPollResult.NotFound
            Case Else
                ret.Result = IPlugInAPI.enumPollResult.Error
        End Select
        Return ret
    End Function
    Public Overrides Sub SetIOMulti(ByVal colSend As List(Of CAPI.CAPIControl))
        ' This builds a new list, so the caller's CAPIControl list is left unchanged. An empty
        ' input still sends one empty list to the plugin.
        Dim col As New List(Of HomeSeer.PluginSdk.Devices.Controls.ControlEvent)
        For Each cc As CAPI.CAPIControl In colSend
            ' The device reference goes to the constructor; the other control fields are copied
            ' one by one below.
            Dim ce As New HomeSeer.PluginSdk.Devices.Controls.ControlEvent(cc.Ref)
            ce.ControlValue = cc.ControlValue
            ce.ControlString = cc.ControlString
            ce.Label = cc.Label
            ce.CCIndex = cc.CCIndex
            ' ControlUse crosses between the two enums by integer value, like the status
            ' conversion above.
            ce.ControlUse = CType(CInt(cc.ControlUse), HomeSeer.PluginSdk.Devices.Controls.EControlUse)
            col.Add(ce)
        Next
        ' The whole batch goes to the plugin in one call, in the same order as colSend.
        PluginInterface.SetIOMulti(col)
    End Sub
    Public Overrides Sub HSEvent(ByVal EventType As Integer, ByVal parms() As Object)
        ' The event number is cast by value to the SDK's event enum, the counterpart of
        ' PluginHolder.HSEvent.
        PluginInterface.HsEvent(CType(EventType, HomeSeer.PluginSdk.Constants.HSEvent), parms)
    End Sub
    Public Overrides Function PluginFunction(ByVal proc As String, ByVal parms() As Object) As Object
        Return PluginInterface.PluginFunction(proc, parms)
    End Function
    Public Overrides Function PluginPropertyGet(ByVal prop As String, ByVal parms() As Object) As Object
        ' The SDK getter takes only the property name, so parms is not passed on.
        Return PluginInterface.PluginPropertyGet(prop)
    End Function
    Public Overrides Sub PluginPropertySet(ByVal prop As String, ByVal value As Object)
        PluginInterface.PluginPropertySet(prop, value)
    End Sub
    Public Overrides Function SupportsConfigDevice() As Boolean
        Return PluginInterface.SupportsConfigDevice
    End Function
    Public Overrides Function SupportsConfigDeviceAll() As Boolean
        Return PluginInterface.SupportsConfigDeviceAll
    End Function
    Public Overrides Function HasJuiDeviceConfigPage(ByVal dvref As Integer) As Boolean
        ' This asks the plugin to build the whole page and only tests whether the returned text is
        ' non-empty. The page is not kept, so each call costs a full round trip to the plugin.
        Return Not String.IsNullOrEmpty(PluginInterface.GetJuiDeviceConfigPage(dvref))
    End Function
    Public Overrides Function ActionCount() As Integer
        Return PluginInterface.ActionCount
    End Function
    Public Overrides Function ActionName(ByVal ActionNumber As Integer) As String
        ' The SDK looks up action names by number. ActionNumber is passed through without a range
        ' check.
        Return PluginInterface.GetActionNameByNumber(ActionNumber)
    End Function
End Class
End Namespace
