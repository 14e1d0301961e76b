Imports System.Reflection

Namespace SyvoNia
''' <summary> 
''' This class is used with the GetPluginList JSON API call.  This call is in-turn used to populate the "HS API Plugin List"
''' section of the system status page, and is also used by local and remote add-on managers. 
''' </summary> 
<Serializable()>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class PluginList

    Public Name As String = "HomeSeer Installed Plugins"
    Public Version As String = "1.0"  'depricated
    ''' <summary>
    ''' The ArrayList is untyped, so any object added here is serialized as it is. Only PluginInfo
    ''' objects should go in, or clients get entries of another shape.
    ''' </summary>
    Public Plugins As New ArrayList ' of PluginInfo

End Class

''' <summary> 
''' Used by the <see cref="PluginList" /> class.
''' </summary> 
<Serializable()>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class PluginInfo

    ''' <summary>
    ''' An explicit parameterless constructor keeps the class creatable without arguments even if a
    ''' constructor with parameters is added later.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Property Name As String = ""
    Public Property Version As String = ""
    Public Property VersionAvailable As String = ""
    ''' <summary>
    ''' Nothing here compares Version with VersionAvailable. The caller must set this flag so that
    ''' it agrees with those two strings.
    ''' </summary>
    Public Property UpdateAvailable As Boolean

End Class

''' <summary> 
''' Supports the <see cref="ImageList" /> class which is used to present device status images in the HS-Touch application.
''' </summary> 
<Serializable()>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class StatusImage
    Public Sub New()

    End Sub

    Public Property path As String = ""
    ''' <summary>
    ''' Base64 turns every 3 bytes into 4 characters, so a 3,000 byte image becomes a 4,000
    ''' character string.
    ''' </summary>
    Public Property base64Image As String = ""
End Class

''' <summary> 
''' This class is used on the js/griddev.asp page to display devices.
''' </summary> 
<Serializable()>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class ImageList
    Public Name As String = "HomeSeer Status Images"
    Public Version As String = "1.0"  'depricated
    Public Images As New ArrayList ' of StatusImage

End Class

''' <summary> 
''' Serves as a return class for the GetJSONDevices JSON call. The properties include all details
''' about the device including any 'members' of the device.  Members are other devices owned by 
''' (child) of a parent device.  An example would be a device that has an energy usage value and
''' a temperature value.  Both temperature value and energy usage value can be presented as a settable
''' load or temperature sensor device, in addition to being a member of the 'master device.'
''' </summary> 
<Serializable()>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class device_datav2
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The brackets only escape the identifier. The member is still named ref when serialized.
    ''' </summary>
    Public Property [ref] As Integer
    Public Property name As String = ""
    Public Property [location] As String = ""
    Public Property [location2] As String = ""
    ''' <summary>
    ''' The empty parentheses are an empty parameter list. This is a single Double, not an array.
    ''' </summary>
    Public Property value() As Double
    Public Property status As String = ""
    Public Property device_type_string As String = ""
    ''' <summary>
    ''' Until assigned, this holds the minimum Date value rather than Nothing.
    ''' </summary>
    Public Property last_change As Date
    Public Property relationship As Integer
    Public Property hide_from_view As Boolean

    ''' <summary>
    ''' Unlike the string members, this has no initializer. It stays Nothing, not an empty array,
    ''' until assigned, and the same holds for device_type.
    ''' </summary>
    Public Property associated_devices As Integer()
    Public Property device_type As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
    Public Property device_image As String = ""
    Public Property UserNote As String = ""
    Public Property UserAccess As String = ""
    Public Property status_image As String = ""
    Public Property voice_command As String = ""
    ''' <summary>
    ''' Being unsigned, this value can never be negative.
    ''' </summary>
    Public Property misc As UInteger
    Public Property interface_name As String = ""

    '' New in V2
    Public Property children As New Generic.List(Of device_datav2)
    ''' <summary>
    ''' These lists start empty rather than Nothing, so a device without pairs still serializes them
    ''' as empty lists.
    ''' </summary>
    Public Property ControlPairs As New Generic.List(Of HomeSeerAPI.CAPI.CAPIControl)
    Public Property StatusPairs As New Generic.List(Of HomeSeerAPI.VSVGPairs.VSPair)

End Class

''' <summary> 
''' Serves as a return class for the GetJSONDevices JSON call. The properties include all details
''' about the device including any 'members' of the device.  Members are other devices owned by 
''' (child) of a parent device.  An example would be a device that has an energy usage value and
''' a temperature value.  Both temperature value and energy usage value can be presented as a settable
''' load or temperature sensor device, in addition to being a member of the 'master device.'
''' </summary> 
<Serializable()>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class device_data

    Public Property [ref] As Integer
    Public Property name As String = ""
    Public Property [location] As String = ""
    Public Property [location2] As String = ""
    Public Property value() As Double
    Public Property status As String = ""
    Public Property device_type_string As String = ""
    Public Property last_change As Date
    Public Property relationship As Integer
    Public Property hide_from_view As Boolean

    Public Property associated_devices As Integer()
    Public Property device_type As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
    ''' <summary>
    ''' Only this version-one shape carries device_type_values, and only device_datav2 carries
    ''' children and status pairs.
    ''' </summary>
    Public Property device_type_values As Integer()

    Public Property UserNote As String = ""
    Public Property UserAccess As String = ""
    Public Property status_image As String = ""
    Public Property voice_command As String = ""
    Public Property misc As UInteger
    Public Property interface_name As String = ""

End Class

''' <summary> 
''' Serves as a return class for the GetJSONCounters JSON call.  The properties include all current counters' values.
''' </summary> 
<Serializable()>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class counter_data

    Public Property name As String = ""
    Public Property value() As Double

End Class

''' <summary> 
''' Serves as a return class for the GetJSONControls JSON call.  The properties include all device
''' control pairs.
''' </summary> 
<Serializable()>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class device_control

    Public Property [ref] As Integer
    Public Property name As String = ""
    Public Property [location] As String = ""
    Public Property [location2] As String = ""
    Public Property voice_command As String = ""

    ''' <summary>
    ''' This is an untyped ArrayList, unlike the typed ControlPairs list in device_datav2, so the
    ''' compiler does not check what is added.
    ''' </summary>
    Public ControlPairs As New ArrayList

End Class

''' <summary> 
''' Serves as a return class for the GetJSONDevices JSON call. The properties include all details
''' about the device including any 'members' of the device.  Members are other devices owned by 
''' (child) of a parent device.  An example would be a device that has an energy usage value and
''' a temperature value. Both temperature value and energy usage value can be presented as a settable
''' load or temperature sensor device, in addition to being a member of the 'master device.'
''' </summary> 
<Serializable()>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopLevelV2

    Public Name As String = "HomeSeer Devices Everything"
    Public Version As String = "2.2"

    ''' <summary>
    ''' This defaults to False, so it must be set explicitly whenever the other setting applies.
    ''' </summary>
    Public TempFormatF As Boolean
    Public LocationFirst As Boolean = False

    ''' <summary>
    ''' Devices is a typed list, but Events is an untyped ArrayList, so only Devices is checked by
    ''' the compiler.
    ''' </summary>
    Public Devices As Generic.List(Of device_datav2) = New Generic.List(Of device_datav2)

    Public Events As New ArrayList

End Class

''' <summary> 
''' Serves as a return class for the GetDeviceListFull JSON call. The properties include all details
''' about the device including any 'members' of the device.  Members are other devices owned by 
''' (child) of a parent device.  An example would be a device that has an energy usage value and
''' a temperature value.  Both temperature value and energy usage value can be presented as a settable
''' load or temperature sensor device, in addition to being a member of the 'master device.'
''' </summary> 
<Serializable()>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopLevel

    Public Name As String = "HomeSeer Devices"
    Public Version As String = "1.1"

    Public TempFormatF As Boolean

    Public Devices As New ArrayList

End Class

''' <summary> 
''' Serves as a return class holding a collection of <see cref="event_control" /> objects.
''' </summary> 
<Serializable()>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopLevelEvents

    Public Name As String = "HomeSeer Events"
    Public Version As String = "1.0"  'depricated
    Public Events As New ArrayList ' of event_control

End Class

''' <summary> 
''' Serves as a return class for the GetJSONCounters JSON call. The properties include all 
''' current counters' values.
''' </summary> 
<Serializable()>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopLevelCounters

    Public Name As String = "HomeSeer Counters"
    Public Version As String = "1.0"  'depricated
    Public Counters As New ArrayList ' of counter_data

End Class

''' <summary> 
''' This class is an element of the <see cref="TopLevelEvents" /> class.
''' </summary> 
<Serializable()>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class event_control

    Public Group As String = ""
    Public Name As String = ""
    Public id As Integer
    Public voice_command As String = ""
    Public voice_command_enabled As Boolean

End Class

''' <summary> 
''' This class is used as a return for the GetLocations JSON API call.  
''' </summary> 
<Serializable()>
<Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class locations

    Public Name As String = "HomeSeer Locations"
    Public Version As String = "1.0"  'depricated

    ''' <summary>
    ''' Neither list has an initializer. Both stay Nothing until the caller assigns them.
    ''' </summary>
    Public location2 As IList
    Public location1 As IList

End Class

End Namespace
