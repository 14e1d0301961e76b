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

Friend Enum Reminder_Type As Integer
    Speak = 0
    Email = 1
    Phone = 2
End Enum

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
