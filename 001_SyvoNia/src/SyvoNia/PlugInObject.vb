' Wraps a plugin named by a plugin name and an optional instance, and forwards capability queries
' to the host interface. The constructor splits the incoming text into the two fields, which the
' properties then read or replace. Capabilities passes both fields to
' Global_Vars2.hsiface.PluginFunction. The remaining properties return fixed values.
Namespace SyvoNia
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class PluginObject

#Region "Variables"
    Private sName As String
    Private sInstance As String

    Public ReadOnly Property Capabilities As String
        Get
            ' The host is asked again on each read, with nothing cached, and the result is
            ' converted with CStr.
            Return CStr(Global_Vars2.hsiface.PluginFunction(sName, sInstance, "Capabilities", Nothing))
        End Get
    End Property

#End Region

#Region "Plugin Base Properties"
    Public Property Name As String
        Get
            Return sName
        End Get
        Set(value As String)
            sName = value
        End Set
    End Property

    Public Property Instance As String
        Get
            Return sInstance
        End Get
        Set(value As String)
            sInstance = value
        End Set
    End Property

    Public ReadOnly Property GetMultiZoneAPI As String
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property NumInstances As Integer
        Get
            ' This stays 1 even when an instance name is set.
            Return 1
        End Get
    End Property

    Public ReadOnly Property GetInstanceName As String
        Get
            Return sInstance
        End Get
    End Property

    ''' <summary>
    ''' Bool checking whether the plugin raises generic callbacks.  Always returns false.
    ''' </summary>
    Public ReadOnly Property RaisesGenericCallbacks As Boolean
        Get
            Return False
        End Get
    End Property

#End Region


    Public Sub New(ByVal PluginName As String)
        ' For example, "Zone:Kitchen" gives name "Zone" and instance "Kitchen", "a:b:c" drops "c",
        ' and "Zone:" leaves an empty instance.
        If (PluginName.Contains(":")) Then
            ' presumbly we want to load a specific instance
            Dim temp() As String = PluginName.Split(":"c)
            sName = temp(0)
            sInstance = temp(1)
        Else
            sName = PluginName
            sInstance = ""
        End If
    End Sub

End Class
End Namespace
