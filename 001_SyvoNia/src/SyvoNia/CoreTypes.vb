' Small types of the server's core that the files use and declare nowhere: the stored forms of a
' device (JSON file, legacy .hsd records), reminder kinds, time spans, device commands.
Imports Scheduler.Classes

Namespace SyvoNia

''' <summary>
''' A device as it is kept in devices.json.
''' </summary>
Public Class JsonDevice
    Public Device As DeviceClass

    Public Sub New()
    End Sub

    Public Sub New(ByVal dv As DeviceClass)
        Device = dv
    End Sub

    Public Function GetDeviceClass() As DeviceClass
        Return Device
    End Function
End Class

''' <summary>
''' A record of the legacy .hsd database: named values (first format).
''' </summary>
<Serializable()>
Public Class clsDBStore
    Private mNamed As New Hashtable

    Public Sub AddNamed(ByVal sName As String, ByVal oValue As Object)
        mNamed(sName) = oValue
    End Sub

    Public Function GetNamed(ByVal sName As String) As Object
        Return mNamed(sName)
    End Function

    Public Function GetNamedKeys() As String()
        Dim keys(mNamed.Count - 1) As String
        mNamed.Keys.CopyTo(keys, 0)
        Return keys
    End Function

    Public ReadOnly Property NamedCount As Integer
        Get
            Return mNamed.Count
        End Get
    End Property
End Class

''' <summary>
''' A record of the legacy .hsd database, second format (object version above 100).
''' </summary>
<Serializable()>
Public Class clsDBStoreV2
    Inherits clsDBStore
End Class

''' <summary>
''' A plug-in's extra data of a device as the legacy .hsd records keep it: named and unnamed values.
''' </summary>
<Serializable()>
Public Class clsPlugExtraDataV2
    Inherits clsDBStore
    Private mUnNamed As New ArrayList

    Public Sub AddUnNamed(ByVal oValue As Object)
        mUnNamed.Add(oValue)
    End Sub

    Public Function GetAllUnNamed() As Object()
        Return mUnNamed.ToArray
    End Function
End Class

Friend Enum Reminder_Type As Integer
    Speak = 0
    Email = 1
    Phone = 2
End Enum

''' <summary>
''' How the device page shows the devices (setting gDeviceViewFormat).
''' </summary>
Public Enum DeviceViewFormatValues As Integer
    List = 0
    Grid = 1
    Rich = 2
End Enum

''' <summary>
''' Sunrise, sunset and solar noon of today for a place (NOAA's approximation). Longitude and
''' TimeZone count west as positive (71.03 and 5 for 71.03 W at UTC-5); DaySavings adds an hour.
''' </summary>
Public Class clsSunrise
    Public Latitude As Double
    Public Longitude As Double
    Public TimeZone As Double
    Public DaySavings As Boolean
    Public Sunrise As Date
    Public Sunset As Date
    Public SolarNoon As Date

    Public Sub CalculateSun()
        Dim today As Date = Date.Today
        Dim g As Double = 2 * Math.PI / 365 * (today.DayOfYear - 1)
        Dim eqTime As Double = 229.18 * (0.000075 + 0.001868 * Math.Cos(g) - 0.032077 * Math.Sin(g) - 0.014615 * Math.Cos(2 * g) - 0.040849 * Math.Sin(2 * g))
        Dim decl As Double = 0.006918 - 0.399912 * Math.Cos(g) + 0.070257 * Math.Sin(g) - 0.006758 * Math.Cos(2 * g) + 0.000907 * Math.Sin(2 * g) - 0.002697 * Math.Cos(3 * g) + 0.00148 * Math.Sin(3 * g)
        Dim lat As Double = Latitude * Math.PI / 180
        Dim cosHA As Double = Math.Cos(90.833 * Math.PI / 180) / (Math.Cos(lat) * Math.Cos(decl)) - Math.Tan(lat) * Math.Tan(decl)
        Dim ha As Double = Math.Acos(Math.Max(-1, Math.Min(1, cosHA))) * 180 / Math.PI
        ' minutes after local midnight: UTC minutes, less the zone, plus the summer hour
        Dim shift As Double = -TimeZone * 60 + If(DaySavings, 60, 0)
        Dim noon As Double = 720 + 4 * Longitude - eqTime + shift
        SolarNoon = today.AddMinutes(noon)
        Sunrise = today.AddMinutes(noon - 4 * ha)
        Sunset = today.AddMinutes(noon + 4 * ha)
    End Sub
End Class

Public Class Device_Constants
    ''' <summary>
    ''' The device codes per letter code (1..999).
    ''' </summary>
    Public Const device_code_count As Integer = 999
End Class

Public Class clsDHMS
    Public iDays As Integer
    Public iHours As Integer
    Public iMinutes As Integer
    Public iSeconds As Integer
End Class

''' <summary>
''' The command a device trigger or action names (see Device_Command_String).
''' </summary>
Public Enum DEVICE_COMMAND As Integer
    No_Cmd = 0
    Status_On = 1
    Status_Off = 2
    press_on = 3
    press_off = 4
    set_level = 5
    set_value = 6
    value_increment = 7
    value_decrement = 8
    INCREASE = 9
    DECREASE = 10
    Other = 11
    Any_Command = 12
End Enum

End Namespace

Namespace Scheduler.Classes

''' <summary>
''' A string built up piece by piece (Add), read whole (value).
''' </summary>
Public Class clsString
    Private sb As New Text.StringBuilder

    Public Sub Add(ByVal s As String)
        sb.Append(s)
    End Sub

    Public ReadOnly Property value As String
        Get
            Return sb.ToString
        End Get
    End Property
End Class

''' <summary>
''' The options of a control parsed by ParseAttributes.
''' </summary>
Public Structure CONTROL_PARMS
    Public caption As String
    Public ListIndex As Integer
    Public Multiline As Integer
    Public ExpandColumns As Integer
    Public NoNewLine As Boolean
    Public OnChange As Boolean
    Public Sorted As Boolean
    Public Visible As Boolean
    Public password As Boolean
    Public width As Integer
End Structure

End Namespace
