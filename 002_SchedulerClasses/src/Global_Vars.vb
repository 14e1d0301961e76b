' Globals of the event and device model that 001 and 002 both reach (module Scheduler.Global_Vars2 etc.).
Namespace Global.Scheduler

    Public Module Global_Vars2
        Public EventManager As Classes.clsEventManager
        Public gExePath As String = ""
        Public gStartingUp As Boolean
        Public gCreateVirtDevicesForCountersTimers As Boolean
        Public gSelectors As New clsSelector
        Public gDebug As Integer
        Public gCatchingUp As Boolean
        Public gMailTrigger As Integer
    End Module

    Public Module Global_Vars
        Public gSMTPTo As String = ""
        Public gSMTPDefSubj As String = ""
        Public gSMTPDefMess As String = ""
    End Module

    Public Module Global_Lists
        ''' <summary>
        ''' The devices, keyed "K" &amp; ref; DeviceListSL is the synchronized view of DeviceListSync.
        ''' </summary>
        Public DeviceListSync As New SortedList
        Public DeviceListSL As SortedList = SortedList.Synchronized(DeviceListSync)
        ''' <summary>
        ''' The speaker clients that are connected, as the speech server registers them.
        ''' </summary>
        Public SpeakerClientList As New List(Of Classes.clsSpeakerClientInfo)
    End Module

End Namespace
