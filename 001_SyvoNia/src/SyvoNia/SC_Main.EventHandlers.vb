Imports Scheduler

Namespace SyvoNia
Partial Public Class SC_Main

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind to this instance.
    ''' </summary>
    Private WithEvents ClsSyvoNiaEvents As New SyvoNiaEvents

#Region " Event escapes and smoke detectors "

    ''' <summary>
    ''' Delegate types whose signatures match the handlers below.
    ''' </summary>
    Public Delegate Sub SetConfigChangeEventRaise(ByVal cond_type As HomeSeer.PluginSdk.Systems.EConfigChangeTarget, ByVal id As Integer, ByVal dev_or_ev_ref As Integer, ByVal DAC As HomeSeer.PluginSdk.Systems.EConfigChangeAction, ByVal WhatChanged As String)
    ''' <summary>
    ''' The ByRef parameters in RemoveDeviceFromHomeSeerRaise and QueueDeviceSaveRaise carry through
    ''' to the handlers. Inside a handler, the device argument is the raiser's own variable, so an
    ''' assignment to it there is seen by the code that raised the event.
    ''' </summary>
    Public Delegate Sub DoDBConfigItemRaise(ByVal DoWhat As Classes.DBDoWhat, ByVal SaveThis As Object, ByVal ref As Integer)
    Public Delegate Sub SetSetupChangeEventRaise(ByVal section As String, ByVal key As String, ByVal value As String)
    Public Delegate Sub ControlDeviceRaise(inCC As Object, LogIt As Boolean, From As String)
    Public Delegate Sub SetDevValueRaise(ByVal Ref As Integer, ByVal Value As Double, trigger_event As Boolean)
    Public Delegate Sub RemoveDeviceFromHomeSeerRaise(ByRef dv As Classes.DeviceClass)
    Public Delegate Sub QueueDeviceSaveRaise(whatToDo As Classes.DBDoWhat, ByRef device As Classes.DeviceClass)
    Public Delegate Sub UnregisterPluginLinksRaise(PluginName As String, InstanceName As String)
    Public Delegate Sub WriteMonRaise(ByVal mtype As String, ByVal msg As String, ByVal color As String, ByVal Pri As Integer, ByVal sFrom As String, ByVal ErrorCode As Integer, ByVal DoSetEvent As Boolean)

#End Region

    ''' <summary>
    ''' Forwards the arguments unchanged. Visual Basic event handlers run synchronously, so this
    ''' call finishes on the raising thread before its RaiseEvent returns.
    ''' </summary>
    Private Sub SetConfigChangeEvent_Event(cond_type As HomeSeer.PluginSdk.Systems.EConfigChangeTarget, id As Integer, dev_or_ev_ref As Integer, DAC As HomeSeer.PluginSdk.Systems.EConfigChangeAction, WhatChanged As String) Handles ClsSyvoNiaEvents.SetConfigChangeEventRaise
        SetConfigChangeEvent(cond_type, id, dev_or_ev_ref, DAC, WhatChanged)
    End Sub

    ''' <summary>
    ''' Device and event updates or deletes mark the devices-in-events cache for rebuild before the
    ''' item is handed to the database. Exceptions are logged.
    ''' </summary>
    Private Sub DoDBConfigItem_Event(ByVal DoWhat As Classes.DBDoWhat, ByVal SaveThis As Object, ByVal ref As Integer) Handles ClsSyvoNiaEvents.DoDBConfigItemRaise
        Try
            ' Only the four device and event update and delete actions set the cache flag. Every
            ' other DoWhat goes straight to the database call without touching it.
            Select Case DoWhat
                Case Classes.DBDoWhat.DeviceUpdate, Classes.DBDoWhat.DeviceDelete, Classes.DBDoWhat.EventUpdate, Classes.DBDoWhat.EventDelete
                    ' The flag is set before the database call. A failed save therefore still
                    ' leaves the cache marked for rebuild. For example, DeviceDelete sets it to
                    ' True, and then AlvoTra.DoDBConfigItem runs even if that call throws.
                    Global_UtilsHS4.functions.DeviceInEventsCacheNeedsRebuild = True
            End Select
            AlvoTra.DoDBConfigItem(DoWhat, SaveThis, ref)
        Catch ex As Exception
            ' The message carries the action name and ref, for example "DeviceUpdate, ref 42". It
            ' is logged with no colour, priority 0, error code 0 and DoSetEvent False. The
            ' exception is not rethrown, so the raiser carries on as though the call had
            ' succeeded.
            WriteMon("Error", "DoDBConfigItem failed (" & DoWhat.ToString & ", ref " & ref.ToString & "): " & ex.Message, "", 0, "DoDBConfigItem_Event", 0, False)
        End Try
    End Sub
    Private Sub SetSetupChangeEvent_Event(ByVal section As String, ByVal key As String, ByVal value As String) Handles ClsSyvoNiaEvents.SetSetupChangeEventRaise
        SetSetupChangeEvent(section, key, value)
    End Sub

    Private Sub ControlDevice_Event(inCC As Object, LogIt As Boolean, From As String) Handles ClsSyvoNiaEvents.ControlDeviceRaise
        ControlDevice(inCC, LogIt, From)
    End Sub

    ''' <summary>
    ''' The value and trigger_event flag pass through unchanged. The handler adds no check of its
    ''' own on Ref.
    ''' </summary>
    Public Sub SetDevValue_Event(Ref As Integer, Value As Double, trigger_event As Boolean) Handles ClsSyvoNiaEvents.SetDevValueRaise
        SetDevValue(Ref, Value, trigger_event)

    End Sub

    ''' <summary>
    ''' The ByRef is kept on the call, so the device variable goes on to RemoveDeviceFromHomeSeer as
    ''' the same reference the raiser holds.
    ''' </summary>
    Public Sub RemoveDeviceFromHomeSeer_Event(ByRef dv As Classes.DeviceClass) Handles ClsSyvoNiaEvents.RemoveDeviceFromHomeSeerRaise
        RemoveDeviceFromHomeSeer(dv)

    End Sub

    Public Sub QueueDeviceSave_Event(whatToDo As Classes.DBDoWhat, ByRef device As Classes.DeviceClass) Handles ClsSyvoNiaEvents.QueueDeviceSaveRaise
        ' The save is handed to HSDB with the same action code the raiser chose. No cache flag is
        ' set here, unlike the DoDBConfigItem path.
        HSDB.QueueDeviceSave(whatToDo, device)

    End Sub

    ''' <summary>
    ''' Removes every registration a plug-in instance made: web links, config and help links, pages,
    ''' proxy speak and callbacks.
    ''' </summary>
    Public Sub UnregisterPluginLinks_Event(PluginName As String, InstanceName As String) Handles ClsSyvoNiaEvents.UnregisterPluginLinksRaise
        ' Remove Pluign entries from Web server
        gWebServer.UnRegisterLinks(PluginName, InstanceName)
        ' Both the config link and the help links are removed with the same plug-in and instance
        ' pair as the main links above.
        gWebServer.UnRegisterConfigLink(PluginName, InstanceName)
        gWebServer.UnRegisterHelpLinks(PluginName, InstanceName)

        ' The registered pages are dropped after the web links, again keyed by plug-in and
        ' instance name.
        hsapplication.UnregisterPages(PluginName, InstanceName)

        gHSPI.UnRegisterProxySpeakPlug(PluginName, InstanceName)
        ' RemoveCallbacks receives the plug-in name and 0. The instance name is not among its
        ' arguments.
        RemoveCallbacks(PluginName, 0)
    End Sub

    Public Sub WriteMon_Event(mtype As String, msg As String, color As String, Pri As Integer, sFrom As String, ErrorCode As Integer, DoSetEvent As Boolean) Handles ClsSyvoNiaEvents.WriteMonRaise
        ' The seven arguments are forwarded in the same order, so the delegate and WriteMon must
        ' keep matching parameter lists.
        WriteMon(mtype, msg, color, Pri, sFrom, ErrorCode, DoSetEvent)
    End Sub

    ''' <summary>
    ''' Errors while stopping are ignored.
    ''' </summary>
    Public Sub StopWebServer()
        Try
            ' Any exception is swallowed here, so a shutdown sequence that calls this method goes
            ' on to its later steps even if the server fails to stop.
            gWebServer.StopHTTPServer()
        Catch ex As Exception

        End Try
    End Sub


End Class
End Namespace
