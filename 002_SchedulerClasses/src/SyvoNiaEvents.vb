' The seam from the model (002) up to the server (001): the model calls the shared methods, the
' server holds one instance WithEvents (SC_Main.EventHandlers.vb) and handles the events it raises.
Imports HomeSeer.PluginSdk.Systems
Imports Scheduler.Classes

Namespace Global.Scheduler

''' <summary>
''' Each shared method below raises the matching event on the last instance created. If no instance
''' exists yet, or no handler is attached, the call does nothing and raises no error, so the model
''' can call these safely before the server is wired up.
''' </summary>
Public Class SyvoNiaEvents

    ''' <summary>
    ''' The instance the server created last; the shared methods raise its events.
    ''' </summary>
    Private Shared mInstance As SyvoNiaEvents

    Public Event SetConfigChangeEventRaise(ByVal cond_type As EConfigChangeTarget, ByVal id As Integer, ByVal dev_or_ev_ref As Integer, ByVal DAC As EConfigChangeAction, ByVal WhatChanged As String)
    Public Event DoDBConfigItemRaise(ByVal DoWhat As DBDoWhat, ByVal SaveThis As Object, ByVal ref As Integer)
    Public Event SetSetupChangeEventRaise(ByVal section As String, ByVal key As String, ByVal value As String)
    Public Event ControlDeviceRaise(inCC As Object, LogIt As Boolean, From As String)
    Public Event SetDevValueRaise(ByVal Ref As Integer, ByVal Value As Double, trigger_event As Boolean)
    Public Event RemoveDeviceFromHomeSeerRaise(ByRef dv As DeviceClass)
    Public Event QueueDeviceSaveRaise(whatToDo As DBDoWhat, ByRef device As DeviceClass)
    Public Event UnregisterPluginLinksRaise(PluginName As String, InstanceName As String)
    Public Event WriteMonRaise(ByVal mtype As String, ByVal msg As String, ByVal color As String, ByVal Pri As Integer, ByVal sFrom As String, ByVal ErrorCode As Integer, ByVal DoSetEvent As Boolean)

    ''' <summary>
    ''' Each new instance replaces the shared one. If a second instance is created, only the second
    ''' receives the events raised through the shared methods.
    ''' </summary>
    Public Sub New()
        mInstance = Me
    End Sub

    Public Shared Sub SetConfigChangeEvent(cond_type As EConfigChangeTarget, id As Integer, dev_or_ev_ref As Integer, DAC As EConfigChangeAction, WhatChanged As String)
        ' The RaiseEvent field is the event's backing delegate. It is Nothing while no handler is
        ' attached, so the two null checks skip the call both when no instance exists and when
        ' nothing has subscribed.
        mInstance?.SetConfigChangeEventRaiseEvent?.Invoke(cond_type, id, dev_or_ev_ref, DAC, WhatChanged)
    End Sub

    ''' <summary>
    ''' When the optional arguments are omitted, handlers receive Nothing as SaveThis and 0 as ref.
    ''' </summary>
    Public Shared Sub DoDBConfigItem(DoWhat As DBDoWhat, Optional SaveThis As Object = Nothing, Optional ref As Integer = 0)
        mInstance?.DoDBConfigItemRaiseEvent?.Invoke(DoWhat, SaveThis, ref)
    End Sub

    Public Shared Sub SetDevValue(Ref As Integer, Value As Double, trigger_event As Boolean)
        mInstance?.SetDevValueRaiseEvent?.Invoke(Ref, Value, trigger_event)
    End Sub

    ''' <summary>
    ''' The device is passed by reference all the way to the handler, so a handler that assigns a
    ''' new object to its device parameter changes the caller's variable.
    ''' </summary>
    Public Shared Sub QueueDeviceSave(whatToDo As DBDoWhat, ByRef device As DeviceClass)
        mInstance?.QueueDeviceSaveRaiseEvent?.Invoke(whatToDo, device)
    End Sub

    Public Shared Sub WriteMon(mtype As String, msg As String, color As String, Pri As Integer, sFrom As String, ErrorCode As Integer, DoSetEvent As Boolean)
        mInstance?.WriteMonRaiseEvent?.Invoke(mtype, msg, color, Pri, sFrom, ErrorCode, DoSetEvent)
    End Sub

End Class

End Namespace
