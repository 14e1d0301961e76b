' A registered event callback (plugin, script or in-process object) and a queued callback waiting for the callback thread.
Namespace Scheduler
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class objcb
    Public evtype As HomeSeerAPI.Enums.HSEvent
    ' plugin callbacks (Script blank)
    Public PIName As String = ""
    Public PIInstance As String = ""
    Public ID As String = ""
    Public GenericType As String = ""
    ' script callbacks
    Public Script As String = ""
    Public ScriptProc As String = ""
    ' in-process callbacks
    Public LocalObject As Object
    Public LocalFunction As String = ""
    ' failed calls so far
    Public Strikes As Integer

    Public Sub AddStrike()
        Strikes += 1
    End Sub
End Class

<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class objCallback
    Public Event_Type As HomeSeerAPI.Enums.HSEvent
    Public Parms As Object
End Class
End Namespace
