' The application object logs through the server's log: unqualified calls in the Scheduler namespace would otherwise reach the model's shorter WriteMon.
Namespace Scheduler
Partial Public Class hsapplication

    ''' <summary>
    ''' Every argument passes unchanged, defaults included, so changing a default here changes what
    ''' callers who omit it send to the server log.
    ''' </summary>
    Friend Shared Sub WriteMon(ByVal mtype As String, ByVal msg As String, Optional ByVal color As String = "", Optional ByVal Pri As Integer = 0, Optional ByVal sFrom As String = "HomeSeer", Optional ByVal ErrorCode As Integer = 0, Optional ByVal DoSetEvent As Boolean = True, Optional ByVal DeviceID As Integer = 0, Optional ByVal EventID As Integer = 0)
        SyvoNia.Global_Utils.WriteMon(mtype, msg, color, Pri, sFrom, ErrorCode, DoSetEvent, DeviceID, EventID)
    End Sub

    ''' <summary>
    ''' Typed overload with no device or event IDs. Note the order is type, source, message; in the
    ''' string overload the message comes second.
    ''' </summary>
    Friend Shared Sub WriteMon(ByVal mType As HomeSeer.PluginSdk.Logging.ELogType, ByVal source As String, ByVal msg As String)
        SyvoNia.Global_Utils.WriteMon(mType, source, msg)
    End Sub

    ''' <summary>
    ''' Same as the three-argument typed overload, but it also forwards DeviceID and EventID.
    ''' </summary>
    Friend Shared Sub WriteMon(ByVal mType As HomeSeer.PluginSdk.Logging.ELogType, ByVal source As String, ByVal msg As String, ByVal DeviceID As Integer, ByVal EventID As Integer)
        SyvoNia.Global_Utils.WriteMon(mType, source, msg, DeviceID, EventID)
    End Sub

End Class
End Namespace
