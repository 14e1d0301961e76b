' Partial page builder for the device utility page. Its constructor passes the page name to
' clsPageBuilder, reads three display flags from the HomeSeer Settings section, and then calls
' RestoreUserSort.
Imports System.Reflection
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports System.Web
Imports HomeSeerAPI

Namespace SyvoNia
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Partial Public Class DeviceUtilityPageBuilder
        Inherits clsPageBuilder

        Private VD_temp As clsSelector.clsViewSortStateData = Nothing
        Public Const PAGE_NAME As String = "deviceutility"
        Private checkedDevices As New ArrayList
        Private PostBusy As Boolean
        Private backto As String = "devices.html"
        Private pollDeviceCollection As New Queue
        Private pollBusy As Boolean
        Private UserSort As New Hashtable
        Private UserSortFileLockObj As Object = New Object
        Public Shared iUnique As Integer
        Private idindex As Integer
        Private rowindex As Integer

#Region "Constructor"

        Public Sub New(pagename As String)
            MyBase.New(pagename)

            ' CBool turns the setting text into a Boolean. Text such as "True" or "False"
            ' converts, while text that is neither boolean nor numeric throws
            ' InvalidCastException.
            groupPhysical = CBool(GetConfigSetting("HomeSeer", "Settings", "groupPhysical", "True"))
            ' This is the only flag that is trimmed, so surrounding spaces are tolerated here
            ' alone.
            gHideDevices = CBool(GetConfigSetting("HomeSeer", "Settings", "gHideDevices", "False").Trim())
            gWideScreen = CBool(GetConfigSetting("HomeSeer", "Settings", "gWideScreen", "False"))

            Me.RestoreUserSort()
        End Sub

#End Region

    End Class

End Namespace
