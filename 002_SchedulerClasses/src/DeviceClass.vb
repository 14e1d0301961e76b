Imports HomeSeer.PluginSdk.Devices
Imports HomeSeerAPI
Imports Newtonsoft.Json

''' <summary>
''' The server's record of a device: its names and address, value and status, status/graphic
''' pairs, flags, relationship to other devices and plug-in data. Saved as JSON. The legacy
''' accessors take the host as first argument, which they do not need.
''' </summary>
<Serializable()> Public Class DeviceClass
    ''' <summary>
    ''' Reference number of the device. HSGetParent passes a value taken from HSAssociatedDevices to
    ''' Global_Utils.GetDeviceByRef, so the entries of that array are values of this field on other
    ''' devices.
    ''' </summary>
    Public HSRef As Integer
    Public HSName As String = ""
    Public HSLocation As String = ""
    Public HSLocation2 As String = ""
    ''' <summary>
    ''' Backing field of HSAddress, and the name under which the address is saved, since HSAddress
    ''' itself is JsonIgnore. Writes that go straight to this field skip the property's
    ''' Nothing-to-"" mapping.
    ''' </summary>
    Public HSmvarAddress As String = ""
    Public HSCode As String = ""
    Public HSInterface As String = ""
    Public HSInterfaceInstance As String = ""
    Public HSDevice_Type_String As String = ""
    ''' <summary>
    ''' Starts as a fresh instance, so DeviceType_Get returns a usable object unless something later
    ''' replaces this field.
    ''' </summary>
    Public HSDeviceType As New DeviceTypeInfo_m.DeviceTypeInfo
    Public HSUserNote As String = ""
    Public HSUserAccess As String = "Any"
    Public HSVoiceCommand As String = ""
    Public HSScriptName As String = ""
    Public HSScriptFunc As String = ""
    Public HSImage As String = ""
    Public HSImageLarge As String = ""
    Public HSAttention As String = ""
    Public HSButtons As String = ""
    Public HSScaleText As String = ""
    ''' <summary>
    ''' Has no initializer, so unlike HSStringSelected it starts as Nothing rather than an empty
    ''' array.
    ''' </summary>
    Public HSAdditionalDisplayData As String()
    Public HSStringSelected As String() = New String() {}
    ''' <summary>
    ''' Values are held as Object in a Hashtable. TypeNameHandling.Auto on the items writes each
    ''' item's type name into the JSON, so on load they come back as their own class rather than as
    ''' generic JSON objects. ButtonScriptsCount treats a Nothing table as zero scripts.
    ''' </summary>
    <JsonProperty(ItemTypeNameHandling:=TypeNameHandling.Auto)> Public ButtonScripts As New Hashtable
    Public HSStatus_Support As Boolean
    Public HSCan_Dim As Boolean
    Public HSdevValue As Double
    Public HSdevString As String = ""
    ''' <summary>
    ''' Set when the object is constructed; on load, a saved value replaces it.
    ''' </summary>
    Public HSLast_Change As Date = Now
    ''' <summary>
    ''' Serialized field behind both HSRelationship and the legacy Relationship(hs). All three names
    ''' read and write this one value.
    ''' </summary>
    Public HSRelationshipRaw As Enums.eRelationship = Enums.eRelationship.Not_Set
    ''' <summary>
    ''' Starts empty. HSAssociatedDevice_Add and HSAssociatedDevice_Remove build a new array rather
    ''' than change this one in place. HSAssociatedDevices_Count and AssociatedDevices read Nothing
    ''' as empty.
    ''' </summary>
    Public HSAssociatedDevices As Integer() = New Integer() {}
    Public HSLinkedDevice As Integer
    Public HSPlugExtraData As New HomeSeerAPI.PlugExtraData.clsPlugExtraData
    ''' <summary>The dvMISC flags.</summary>
    Public Misc As UInteger
    ''' <summary>
    ''' Kept inverted: IsValueValid returns the negation of this field.
    ''' </summary>
    Public InvalidValue As Boolean
    Public HSOLD_values As String = ""
    Public Version As Double
    ''' <summary>The feature's place in its device's feature list, and whether it is shown first.</summary>
    Public DisplayIndex As Integer
    ''' <summary>
    ''' Either Normal or Prioritized; it is paired with DisplayIndex for ordering a feature in its
    ''' device's list.
    ''' </summary>
    Public DisplayType As Model.Devices.PriorityDisplayType
    Public VSPairs As New clsVSPairs
    ''' <summary>
    ''' Source of GetStatusGraphicCollection, which converts each pair in turn.
    ''' </summary>
    Public VGPairs As New clsVGPairs

    ' The value and status being set, before the change is applied and the triggers see it.
    <JsonIgnore()> Public NewDevValue As Double
    <JsonIgnore()> Public NewDevString As String = ""
    <JsonIgnore()> Public NEW_InvalidValue As Boolean
    <JsonIgnore()> Public ChangedValueORString As Boolean
    <JsonIgnore()> Public HSTimeSinceChange As TimeSpan
    ' The device list's sort keys of the device (status text, address, change time).
    <JsonIgnore()> Public SortString As String = ""
    <JsonIgnore()> Public SortCode As String = ""
    <JsonIgnore()> Public SortTime As String = ""
    ''' <summary>Properties of the plugin SDK that have no field here, as they were set.</summary>
    <JsonProperty(ItemTypeNameHandling:=TypeNameHandling.Auto)> Public OtherProperties As New Dictionary(Of EProperty, Object)
    ' The settings changed through SetPropertyByType since the server last told the plug-ins.
    <NonSerialized()> Private mChangedSettings As New List(Of String)
    ''' <summary>
    ''' Updated on every SetPropertyByType call, under the same lock as the list, even when the
    ''' property is already listed. ChangedSetting_Process leaves it as it is.
    ''' </summary>
    <JsonIgnore()> Public SettingChanged_Time As Date

    ''' <summary>
    ''' JsonIgnore so the address is written only once, through HSmvarAddress. The setter stores ""
    ''' for Nothing, so reads return a non-null value as long as every write goes through this
    ''' property.
    ''' </summary>
    <JsonIgnore()> Public Property HSAddress As String
        Get
            Return HSmvarAddress
        End Get
        Set(value As String)
            HSmvarAddress = If(value, "")
        End Set
    End Property

    ''' <summary>
    ''' JsonIgnore because HSRelationshipRaw already carries the value into the JSON.
    ''' </summary>
    <JsonIgnore()> Public Property HSRelationship As Enums.eRelationship
        Get
            Return HSRelationshipRaw
        End Get
        Set(value As Enums.eRelationship)
            HSRelationshipRaw = value
        End Set
    End Property

    ''' <summary>The device list's name for the hidden flag.</summary>
    Public Enum MISC_FLAG As UInteger
        ''' <summary>
        ''' Same bit as dvMISC.HIDDEN, so a check against either one tests the same flag in Misc.
        ''' </summary>
        NoShow = Enums.dvMISC.HIDDEN
    End Enum

    Public Function IsValueValid() As Boolean
        Return Not InvalidValue
    End Function

    ''' <summary>The control pairs as the plugin SDK's status controls.</summary>
    Public Function GetStatusControlCollection() As List(Of Controls.StatusControl)
        Return Global.Scheduler.Util.Devices.Controls.GetStatusControlCollection(Me)
    End Function

    ''' <summary>The graphic pairs as the plugin SDK's status graphics.</summary>
    Public Function GetStatusGraphicCollection() As List(Of StatusGraphic)
        ' ToList builds a new list each call, so adding to or removing from the result does not
        ' change VGPairs.
        Return VGPairs.GetAllPairs.Select(Function(p) Global.Scheduler.Util.Devices.Converters.ToStatusGraphic(p)).ToList
    End Function

    Public Function ButtonScriptsCount() As Integer
        Return If(ButtonScripts Is Nothing, 0, ButtonScripts.Count)
    End Function

    Public Function dvMISC_Check(m As Enums.dvMISC) As Boolean
        ' True when any bit of m is set in Misc. For example, with Misc = 4 and a mask of 1 Or 4,
        ' the And gives 4, so the result is True.
        Return (Misc And CUInt(m)) <> 0
    End Function

    Public Sub dvMISC_Set(m As Enums.dvMISC)
        ' Or adds the bits of m and leaves the others as they were, so setting a bit that is
        ' already set changes nothing.
        Misc = Misc Or CUInt(m)
    End Sub

    Public Sub dvMISC_Clear(m As Enums.dvMISC)
        ' And Not clears exactly the bits of m. For example, Misc = 5 and m = 1 leave Misc = 4.
        Misc = Misc And Not CUInt(m)
    End Sub

#Region "Relationships"

    ''' <summary>
    ''' The parent of a child device: the first of its associated devices.
    ''' </summary>
    Public Function HSGetParent() As DeviceClass
        ' Returns Nothing unless the device is a Child with at least one associated device. For a
        ' child with {42, 17}, the parent looked up is 42. HSAssociatedDevice_Add appends at the
        ' end, so the first ref added stays first until it is removed.
        If HSRelationshipRaw <> Enums.eRelationship.Child OrElse HSAssociatedDevices Is Nothing OrElse HSAssociatedDevices.Length = 0 Then Return Nothing
        Return Global_Utils.GetDeviceByRef(HSAssociatedDevices(0))
    End Function

    Public Sub HSAssociatedDevice_Add(dvRef As Integer)
        ' Turns Nothing into an empty array so that Contains and Concat below have something to
        ' work on.
        If HSAssociatedDevices Is Nothing Then HSAssociatedDevices = New Integer() {}
        ' Duplicate adds are ignored, so each ref appears at most once in an array built through
        ' this method.
        If HSAssociatedDevices.Contains(dvRef) Then Exit Sub
        ' Builds a new array with dvRef at the end. An array handed out earlier, for example by
        ' AssociatedDevices, keeps its old contents.
        HSAssociatedDevices = HSAssociatedDevices.Concat({dvRef}).ToArray
    End Sub

    Public Sub HSAssociatedDevice_Remove(dvRef As Integer)
        ' Removes every occurrence of dvRef. A ref that is absent changes nothing, and a Nothing
        ' array stays Nothing.
        If HSAssociatedDevices IsNot Nothing Then HSAssociatedDevices = HSAssociatedDevices.Where(Function(r) r <> dvRef).ToArray
    End Sub

    Public Sub HSAssociatedDevice_ClearAll()
        ' Leaves an empty array, not Nothing.
        HSAssociatedDevices = New Integer() {}
    End Sub

    Public Function HSAssociatedDevices_Count() As Integer
        Return If(HSAssociatedDevices Is Nothing, 0, HSAssociatedDevices.Length)
    End Function

#End Region

#Region "Legacy accessors (host argument)"

    ''' <summary>
    ''' Each property in this region reads or writes the same field as its HS-prefixed member, so
    ''' the two spellings always agree.
    ''' </summary>
    Public ReadOnly Property Ref(hs As Object) As Integer
        Get
            Return HSRef
        End Get
    End Property

    ''' <summary>
    ''' Here hs is Optional, unlike in the other accessors, so Name can be read with no argument.
    ''' </summary>
    Public ReadOnly Property Name(Optional hs As Object = Nothing) As String
        Get
            Return HSName
        End Get
    End Property

    Public ReadOnly Property Location(hs As Object) As String
        Get
            Return HSLocation
        End Get
    End Property

    Public ReadOnly Property Location2(hs As Object) As String
        Get
            Return HSLocation2
        End Get
    End Property

    Public ReadOnly Property [Interface](hs As Object) As String
        Get
            Return HSInterface
        End Get
    End Property

    Public ReadOnly Property Image(hs As Object) As String
        Get
            Return HSImage
        End Get
    End Property

    Public ReadOnly Property Device_Type_String(hs As Object) As String
        Get
            Return HSDevice_Type_String
        End Get
    End Property

    Public ReadOnly Property Can_Dim(hs As Object) As Boolean
        Get
            Return HSCan_Dim
        End Get
    End Property

    Public ReadOnly Property Last_Change(hs As Object) As Date
        Get
            Return HSLast_Change
        End Get
    End Property

    Public Property Relationship(hs As Object) As Enums.eRelationship
        Get
            Return HSRelationshipRaw
        End Get
        Set(value As Enums.eRelationship)
            HSRelationshipRaw = value
        End Set
    End Property

    Public ReadOnly Property AssociatedDevices(hs As Object) As Integer()
        Get
            ' When the field is set, the array itself is returned, so changing its elements
            ' changes the device. When the field is Nothing, a new empty array is returned.
            Return If(HSAssociatedDevices, New Integer() {})
        End Get
    End Property

    Public Function DeviceType_Get(hs As Object) As DeviceTypeInfo_m.DeviceTypeInfo
        Return HSDeviceType
    End Function

    Public Function PlugExtraData_Get(hs As Object) As HomeSeerAPI.PlugExtraData.clsPlugExtraData
        Return HSPlugExtraData
    End Function

    Public WriteOnly Property PlugExtraData_Set(hs As Object) As HomeSeerAPI.PlugExtraData.clsPlugExtraData
        Set(value As HomeSeerAPI.PlugExtraData.clsPlugExtraData)
            ' Stores the given object as it is; it is not copied.
            HSPlugExtraData = value
        End Set
    End Property

    Public Function MISC_Check(hs As Object, m As Enums.dvMISC) As Boolean
        ' The MISC_ methods only forward to the dvMISC_ methods, with hs unused.
        Return dvMISC_Check(m)
    End Function

    Public Sub MISC_Set(hs As Object, m As Enums.dvMISC)
        dvMISC_Set(m)
    End Sub

    Public Sub MISC_Clear(hs As Object, m As Enums.dvMISC)
        dvMISC_Clear(m)
    End Sub

#End Region

#Region "Properties of the plugin SDK"

    ''' <summary>
    ''' Sets a property as the plugin SDK names it, and records it as a changed setting.
    ''' </summary>
    Public Sub SetPropertyByType(Prop As EProperty, Value As Object)
        ' Each listed property goes to its field through a VB conversion. If a value cannot be
        ' converted, the conversion throws before the SyncLock below runs, so a failed set is not
        ' recorded as a changed setting.
        Select Case Prop
            Case EProperty.Name : HSName = CStr(Value)
            Case EProperty.Location : HSLocation = CStr(Value)
            Case EProperty.Location2 : HSLocation2 = CStr(Value)
            ' Goes through the HSAddress property, so a Nothing value is stored as "".
            Case EProperty.Address : HSAddress = CStr(Value)
            Case EProperty.Code : HSCode = CStr(Value)
            Case EProperty.Interface : HSInterface = CStr(Value)
            Case EProperty.InterfaceInstance : HSInterfaceInstance = CStr(Value)
            Case EProperty.Image : HSImage = CStr(Value)
            Case EProperty.UserNote : HSUserNote = CStr(Value)
            Case EProperty.UserAccess : HSUserAccess = CStr(Value)
            Case EProperty.VoiceCommand : HSVoiceCommand = CStr(Value)
            Case EProperty.Status : HSdevString = CStr(Value)
            Case EProperty.Value : HSdevValue = CDbl(Value)
            Case EProperty.Version : Version = CDbl(Value)
            Case EProperty.Misc : Misc = CUInt(Value)
            Case EProperty.LastChange : HSLast_Change = CDate(Value)
            ' Converted by number from the SDK's enum into Enums.eRelationship; GetPropertyByType
            ' converts back the same way.
            Case EProperty.Relationship : HSRelationshipRaw = CType(CInt(Value), Enums.eRelationship)
            ' Any IEnumerable(Of Integer) is copied into a new array. Unlike
            ' HSAssociatedDevice_Add, this path does not drop duplicates.
            Case EProperty.AssociatedDevices : HSAssociatedDevices = CType(Value, IEnumerable(Of Integer)).ToArray
            Case EProperty.PlugExtraData
                Dim sdk As PlugExtraData = CType(Value, PlugExtraData)
                ' Replaces the old extra data with a fresh object holding only the SDK object's
                ' named keys, so earlier entries that are not in the SDK object are lost.
                HSPlugExtraData = New HomeSeerAPI.PlugExtraData.clsPlugExtraData
                For Each key As String In sdk.NamedKeys
                    HSPlugExtraData.AddNamed(key, sdk.GetNamed(key))
                Next
            ' Properties with no field of their own are kept as given, replacing any earlier value
            ' for the same key. They are saved with item type names.
            Case Else : OtherProperties(Prop) = Value
        End Select
        SyncLock mChangedSettings
            ' Each property name is listed once. For example, setting Name twice and then Location
            ' lists "Name" and "Location", which ChangedSetting_Process returns as
            ' "Name,Location".
            If Not mChangedSettings.Contains(Prop.ToString) Then mChangedSettings.Add(Prop.ToString)
            SettingChanged_Time = Now
        End SyncLock
    End Sub

    Public Function GetPropertyByType(Prop As EProperty) As Object
        Select Case Prop
            Case EProperty.Name : Return HSName
            Case EProperty.Location : Return HSLocation
            Case EProperty.Location2 : Return HSLocation2
            Case EProperty.Address : Return HSAddress
            Case EProperty.Code : Return HSCode
            Case EProperty.Interface : Return HSInterface
            Case EProperty.InterfaceInstance : Return HSInterfaceInstance
            Case EProperty.Image : Return HSImage
            Case EProperty.UserNote : Return HSUserNote
            Case EProperty.UserAccess : Return HSUserAccess
            Case EProperty.VoiceCommand : Return HSVoiceCommand
            Case EProperty.Status : Return HSdevString
            Case EProperty.Value : Return HSdevValue
            Case EProperty.Version : Return Version
            Case EProperty.Misc : Return Misc
            Case EProperty.LastChange : Return HSLast_Change
            ' Converted back to the SDK's ERelationship by number, mirroring SetPropertyByType.
            Case EProperty.Relationship : Return CType(CInt(HSRelationshipRaw), ERelationship)
            ' Returns a new HashSet, so duplicates collapse and changes made by the caller do not
            ' reach the device. A Nothing array is read as empty.
            Case EProperty.AssociatedDevices : Return New HashSet(Of Integer)(AssociatedDevices(Nothing))
            Case EProperty.PlugExtraData
                ' Builds a new SDK object on every call, with each named value converted by CStr.
                ' Editing it does not change the device until it is passed back to
                ' SetPropertyByType.
                Dim sdk As New PlugExtraData
                For Each key As String In HSPlugExtraData.GetNamedKeys
                    sdk.AddNamed(key, CStr(HSPlugExtraData.GetNamed(key)))
                Next
                Return sdk
        End Select
        ' Reached only by properties with no case above. A property that was never set returns
        ' Nothing.
        Dim v As Object = Nothing
        OtherProperties.TryGetValue(Prop, v)
        Return v
    End Function

    Public ReadOnly Property ChangedSetting_Count As Integer
        Get
            Return mChangedSettings.Count
        End Get
    End Property

    ''' <summary>
    ''' The settings changed since the last call, comma-separated; the list is emptied.
    ''' </summary>
    Public Function ChangedSetting_Process() As String
        SyncLock mChangedSettings
            ' An empty list gives "". The join and the Clear happen under one lock, so a name
            ' added by a concurrent SetPropertyByType lands either in this result or in the next
            ' one.
            Dim s As String = String.Join(",", mChangedSettings)
            mChangedSettings.Clear()
            Return s
        End SyncLock
    End Function

#End Region
End Class

''' <summary>
''' The script a device button runs (DeviceClass.ButtonScripts, keyed by the button's value).
''' </summary>
<Serializable()> Public Class DeviceButtonScript
    Public Label As String = ""
    Public Value As Double
    Public ButtonRow As UShort
    Public ButtonColumn As UShort
    Public ButtonColumnSpan As UShort
    Public ScriptFile As String = ""
    Public ScriptFunc As String = ""
    Public ScriptParam As String = ""
End Class
