Namespace SyvoNia
Public Module PageBuilderAndMenu
Public Class PageBuilderInit
    Private Shared DeviceUtilityPageReal As DeviceUtilityPageBuilder

    ''' <summary>
    ''' This is Nothing until InitPages has run.
    ''' </summary>
    Public Shared ReadOnly Property DeviceUtilityPage As DeviceUtilityPageBuilder
        Get
            Return DeviceUtilityPageReal
        End Get
    End Property
    ''' <summary>
    ''' One GVars_Timers_Counters_PageBuilder instance is registered under three names, so the
    ''' Timers, Counters and GlobalVariables pages share its state.
    ''' </summary>
    Public Shared Sub InitPages()
        Dim pageTimersCountersGlobalVariables As New GVars_Timers_Counters_PageBuilder("Globals")
        If pageTimersCountersGlobalVariables IsNot Nothing Then
            Scheduler.PageBuilderAndMenu.clsPageBuilder.registerPage("Timers", pageTimersCountersGlobalVariables)
            Scheduler.PageBuilderAndMenu.clsPageBuilder.registerPage("Counters", pageTimersCountersGlobalVariables)
            Scheduler.PageBuilderAndMenu.clsPageBuilder.registerPage("GlobalVariables", pageTimersCountersGlobalVariables)
        End If

        Dim pageEvents As New eventsPageBuilder("events")
        pageEvents.internal = True
        WebUIInterfacesPage = New WebUIInterfaces("Interfaces")
        WebUIInterfacesPage.internal = True
        DeviceUtilityPageReal = New DeviceUtilityPageBuilder("deviceutility")
        DeviceUtilityPageReal.internal = True
        WebUIEnergyPage = New WebUIEnergyPageBuilder("Energy")
        WebUIEnergyPage.internal = True

        Dim PEventLog As New Web_UI_Log("EventLog")
        PEventLog.internal = True

        ' Unlike the pages around it, the json and default pages leave internal unset.
        WebUIJSONPage = New Web_UI_JSON("json")

        WebUIBootstrapDefaultPage = New Web_UI_BootstrapDefault("default")

        Dim pfilespagebuilder As New filesPageBuilder("_files")
        pfilespagebuilder.internal = True

        Web_UI_LinuxToolsPage = New Web_UI_LinuxToolsPageBuilder("LinuxTools")
        Web_UI_LinuxToolsPage.internal = True
    End Sub
End Class
End Module
End Namespace
