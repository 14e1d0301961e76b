Namespace Scheduler.VELBEVAN
''' <summary>
''' Holds one device's IPv4 settings as plain strings, so no address format is checked here.
''' </summary>
Public Class IPv4Address
	Public Property DefaultGateway() As String
	Public Property DhcpEnable() As Boolean
	Public Property IPAddress() As String
	Public Property SubnetMask() As String
End Class
Public Class IPv6Address
	''' <summary>
	''' Typed Object rather than String, unlike the IPv4 gateway, so readers must cast or test its
	''' runtime type.
	''' </summary>
	Public Property DefaultGateway() As Object
	Public Property DhcpEnable() As Boolean
	Public Property IPAddress() As String
	Public Property LinkLocalAddress() As String
End Class
''' <summary>
''' Auto-properties with no validation: counts and ports stay zero and the address objects stay
''' Nothing until assigned.
''' </summary>
Public Class DeviceInfo
	Public Property AlarmInputChannels() As Integer
	Public Property AlarmOutputChannels() As Integer
	Public Property DeviceClass() As String
	Public Property DeviceType() As String
	Public Property HttpPort() As Integer
	Public Property IPv4Address() As IPv4Address
	Public Property IPv6Address() As IPv6Address
	Public Property MachineName() As String
	Public Property Manufacturer() As String
	Public Property Port() As Integer
	Public Property RemoteVideoInputChannels() As Integer
	Public Property SerialNo() As String
	Public Property Vendor() As String
	Public Property Version() As String
	Public Property VideoInputChannels() As Integer
	Public Property VideoOutputChannels() As Integer
End Class
''' <summary>
''' Adds one level of nesting between AmcrestDiscover and the device data.
''' </summary>
Public Class Params
	Public Property deviceInfo() As DeviceInfo
End Class
''' <summary>
''' Top of the chain params.deviceInfo.IPv4Address; any link may be Nothing, so check each before
''' dereferencing.
''' </summary>
Public Class AmcrestDiscover
	Public Property mac() As String
	Public Property method() As String
	Public Property params() As Params
End Class
End Namespace
