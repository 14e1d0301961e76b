' Small types of the event model: name/value pairs, mail entries, speaker clients and plug-in info.

''' <summary>
''' A name and a value for drop lists. A Structure: callers set the fields on a Nothing-initialised local.
''' </summary>
<Serializable()> Public Structure Pair
    Public Name As String
    Public Value As String
End Structure

''' <summary>
''' One entry of a device value selection list: the text shown, the value posted and whether it is selected.
''' </summary>
<Serializable()> Public Class DVSPair
    Public Name As String
    Public Value As String
    Public Selected As Boolean

    Public Sub New()
    End Sub

    Public Sub New(Name As String, Value As String, Selected As Boolean)
        Me.Name = Name
        Me.Value = Value
        Me.Selected = Selected
    End Sub
End Class

''' <summary>
''' A mail message read from a mailbox, as handed to the received-mail trigger.
''' </summary>
<Serializable()> Public Class eMailEntry
    Public mFrom As String = ""
    Public mTo As String = ""
    Public mSubject As String = ""
    Public mBody As String = ""
    Public mBodyHTML As String = ""
    Public UID As String = ""
    Public mIndex As Integer
    Public mDate As String = ""
    Public id As String = ""
    Public handled As Boolean
    Public server_index As Integer
End Class

''' <summary>
''' A speaker client (host and instance) that speak and play-audio actions send to.
''' </summary>
<Serializable()> Public Class clsSpeakerClientInfo
    Public Host As String = ""
    Public Instance As String = ""
    Public HSTouch As Boolean
End Class

''' <summary>
''' What the server knows about one plug-in.
''' </summary>
<Serializable()> Public Class clsPlugInfo
    Public ID As String = ""
    Public PluginName As String = ""
    Public FileName As String = ""
    Public InstanceName As String = ""
    Public ProgID As String = ""
    Public PlugVersion As String = ""
    Public RegistrationStatus As String = ""
    Public LastError As String = ""
    Public AccessLevel As Integer
    Public Capabilities As Integer
    Public HSCOMPort As Boolean
    Public PortName As String = ""
    Public HSOwned As Boolean
    Public SupportsMultipleInstances As Boolean
    Public SupportsMultipleInstancesSingleEXE As Boolean
    Public VersionAvailable As String = ""
    Public UpdateAvailable As Boolean
End Class
