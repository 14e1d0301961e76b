Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports Scheduler
Imports Scheduler.Classes

' The plugin host through its own code: the plugin API served by PluginInit, a plugin that connects,
' registers and creates its device, a control reaching it, a rename on the device page reaching it, its page link, a dropped plugin started
' again, the launch line of a net10 plugin and the licence gate, and the legacy API's device calls.

''' <summary>A plugin of the plugin SDK run in the test process; it joins the host over TCP as a plugin process does.</summary>
Public Class HostTestPlugin
    Inherits AbstractPlugin

    Public ReadOnly Received As New List(Of ControlEvent)
    Public ReadOnly Events As New Concurrent.ConcurrentQueue(Of Object())
    Public DeviceRef As Integer

    Public Overrides ReadOnly Property Id As String
        Get
            Return "HostTest"
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Host Test"
        End Get
    End Property

    Protected Overrides Sub Initialize()
        Dim dd = DeviceFactory.CreateDevice(Id).WithName("Test lamp").WithAddress("ht-1") _
            .WithFeature(FeatureFactory.CreateFeature(Id).WithName("Power").AddButton(0, "Off").AddButton(100, "On")) _
            .PrepareForHs()
        DeviceRef = HomeSeerSystem.CreateDevice(dd)
        HomeSeerSystem.RegisterFeaturePage(Id, "lamp.html", "Lamp page")
        HomeSeerSystem.RegisterEventCB(Constants.HSEvent.CONFIG_CHANGE, Id)
    End Sub

    Protected Overrides Sub OnShutdown()
    End Sub

    Public Overrides Sub HsEvent(eventType As Constants.HSEvent, params() As Object)
        Events.Enqueue(params)
    End Sub

    Public Overrides Sub SetIOMulti(controlEvents As List(Of ControlEvent))
        SyncLock Received
            Received.AddRange(controlEvents)
        End SyncLock
    End Sub
End Class

''' <summary>An install root and the plugin API (HSCF) on a free port of 127.0.0.1, as the start makes them.</summary>
Public Class PluginHostFixture
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "plughost" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Port As Integer
    ' the server object handles the model's seam (device values set through the application object)
    Public ReadOnly Server As New SyvoNia.SC_Main

    Public Sub New()
        For Each d In {"Config", "Data", "Logs", "html"}
            Directory.CreateDirectory(Path.Combine(Root, d))
        Next
        Global.Scheduler.Global_Vars2.gExePath = Root
        Global.Scheduler.Global_Vars2.gStartingUp = False
        If Global.Scheduler.Global_Vars2.EventManager Is Nothing Then Global.Scheduler.Global_Vars2.EventManager = New clsEventManager
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        SyvoNia.Global_Vars2.gHostIP = "127.0.0.1"
        SyvoNia.Global_Vars2.PLUGINAPI_PORT = Port
        SyvoNia.Global_Vars2.gHSPI = New SyvoNia.clsHSPI
        SyvoNia.Global_Vars2.hsiface = New hsapplication
        SyvoNia.Global_Vars2.gHSMedia = New SyvoNia.clsHSMedia
        If SyvoNia.Global_Vars2.HSDB Is Nothing Then SyvoNia.Global_Vars2.HSDB = New SyvoNia.JsonDatabase
        SyvoNia.Global_Vars.gWebServer = New SyvoNia.Web_Server
        SyvoNia.Global_Vars.gStartPluginsInBackground = True
        If SyvoNia.Exec.ExecQ Is Nothing Then SyvoNia.Exec.InitExecThread()
        Assert.True(SyvoNia.PluginInit.Init())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SyvoNia.PluginInit.ShutDown()
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class

Public Class PluginHostTests
    Implements IClassFixture(Of PluginHostFixture)

    Private ReadOnly fx As PluginHostFixture

    Public Sub New(f As PluginHostFixture)
        fx = f
        Global.Scheduler.Global_Vars2.gExePath = fx.Root
        PluginUtil.IOobjs.Clear()
        PluginUtil.IOobjsPending.Clear()
        SyvoNia.Global_Vars2.gHSPI.TifList.Clear()
        File.WriteAllText(Path.Combine(fx.Root, "Config", "settings.ini"), "[Settings]" & vbLf)
    End Sub

    ''' <summary>Starts an in-process plugin's connection to the host and waits until the host holds it initialised.</summary>
    Private Function ConnectPlugin() As HostTestPlugin
        Dim p As New HostTestPlugin
        Dim t As New Thread(Sub() p.Connect({"server=127.0.0.1", "port=" & fx.Port.ToString})) With {.IsBackground = True}
        t.Start()
        ServicesRoot.WaitFor(Function() PluginUtil.IOobjsPendingGet("HostTest") IsNot Nothing AndAlso Not PluginUtil.IOobjsPendingGet("HostTest").IsWaitingToConnect)
        SyvoNia.Global_Vars2.gHSPI.CheckInterfaces()
        Return p
    End Function

    Private Sub DropPlugin()
        Dim hp = PluginUtil.GetPlugin("Host Test")
        If hp IsNot Nothing AndAlso hp.client IsNot Nothing Then hp.client.Disconnect()
    End Sub

    <Fact>
    Public Sub PluginConnectsRegistersAndCreatesItsDeviceAndPage()
        PluginUtil.pluginSetting.AddPlugin("Host Test", "")
        Dim p = ConnectPlugin()
        Try
            ' registered, initialised and kept
            Dim hp = PluginUtil.GetPlugin("Host Test")
            Assert.NotNull(hp)
            Assert.IsType(Of ModernPluginHolder)(hp)
            Assert.Same(hp, PluginUtil.GetPluginHolderByID("hosttest"))
            Assert.False(hp.HasNoInterface)

            ' the device and its feature are in the device list, owned by the plugin
            Dim dv As DeviceClass = Global.Scheduler.Global_Lists.DeviceListSync("K" & p.DeviceRef)
            Assert.Equal("Test lamp", dv.HSName)
            Assert.Equal("HostTest", dv.HSInterface)
            Assert.Single(dv.HSAssociatedDevices)
            Dim feat As DeviceClass = Global.Scheduler.Global_Lists.DeviceListSync("K" & dv.HSAssociatedDevices(0))
            Assert.Equal("Power", feat.HSName)
            Assert.Equal(dv.HSRef, SyvoNia.Global_Utils.GetDeviceByAddress("ht-1").HSRef)

            ' the device as the plugin reads it back through the host
            Dim back As HsDevice = SyvoNia.Global_Vars2.hsiface.GetDeviceWithFeaturesByRef(p.DeviceRef)
            Assert.Equal("Test lamp", back.Name)
            Assert.Equal("Power", back.Features.Single.Name)

            ' its page is a link of the web server
            Assert.Contains(SyvoNia.Web_Server.gRegLinks, Function(rl) rl.wpdObj.link = "HostTest/lamp.html" AndAlso rl.wpdObj.linktext = "Lamp page")
        Finally
            DropPlugin()
        End Try
    End Sub

    <Fact>
    Public Sub ControlFromTheHostReachesThePlugin()
        PluginUtil.pluginSetting.AddPlugin("Host Test", "")
        Dim p = ConnectPlugin()
        Try
            Dim dv As DeviceClass = Global.Scheduler.Global_Lists.DeviceListSync("K" & p.DeviceRef)
            Dim featRef As Integer = dv.HSAssociatedDevices(0)
            Assert.True(SyvoNia.Global_Vars2.hsiface.SendControlForFeatureByValue(featRef, 100))
            ServicesRoot.WaitFor(Function() p.Received.Count > 0)
            Assert.Equal(featRef, p.Received(0).TargetRef)
            Assert.Equal(100.0, p.Received(0).ControlValue)
        Finally
            DropPlugin()
        End Try
    End Sub

    <Fact>
    Public Sub ADeviceRenamedOnItsPageIsTheNoticeThePluginsActOn()
        PluginUtil.pluginSetting.AddPlugin("Host Test", "")
        Dim p = ConnectPlugin()
        Dim ref As Integer = SyvoNia.Global_Vars2.hsiface.NewDeviceRef("Desk lamp")
        ' the server's save thread, as the start runs it after loading the configuration
        Dim th As Thread = Nothing
        SyvoNia.Global_Vars2.HSDB.SaveItemThreadInit(th)
        Try
            PageRequests.PostBack(New SyvoNia.Web_UI_BootstrapDefault("default" & Guid.NewGuid.ToString("N")), "devprop.html", "action=save_device_properties&ref=" & ref & "&name=Reading lamp&location=Study")
            ' CONFIG_CHANGE: 1 device (0), 3 its ref, 4 changed, 5 what changed
            ServicesRoot.WaitFor(Function() p.Events.Any(Function(e) CInt(e(0)) = Constants.HSEvent.CONFIG_CHANGE AndAlso CInt(e(1)) = 0 AndAlso CInt(e(3)) = ref AndAlso
                CInt(e(4)) = Systems.EConfigChangeAction.DeviceEdit AndAlso CStr(e(5)).Contains("Name") AndAlso CStr(e(5)).Contains("Location")), 20)
        Finally
            SyvoNia.Global_Vars2.gInShutDown = True
            SyvoNia.Global_Vars2.HSDB.StopSaveItemThread(th)
            SyvoNia.Global_Vars2.gInShutDown = False
            DropPlugin()
            ' the plugin's own device goes with it, so the address stays its next device's
            SyvoNia.Global_Vars2.hsiface.DeleteDevicesByInterface("HostTest")
        End Try
    End Sub

    ''' <summary>A plugin program (a net10 apphost stands in here: a script that notes its start) with its package descriptor.</summary>
    Private Function InstallNetPlugin(ByVal bare As String, ByVal plugName As String, ByVal id As String, ByVal price As String) As String
        Dim marker As String = Path.Combine(fx.Root, bare & ".started")
        Dim app As String = Path.Combine(fx.Root, bare)
        File.WriteAllText(app, "#!/bin/sh" & vbLf & "echo ""$@"" > """ & marker & """" & vbLf)
        Process.Start("chmod", "+x """ & app & """").WaitForExit()
        File.WriteAllText(app & ".runtimeconfig.json", "{}")
        File.WriteAllText(app & ".exe.json", "{""config_version"":""3"",""Price"":""" & price & """,""EXEFile"":""" & bare & ".exe"",""ID"":""" & id & """,""plugin_name"":""" & plugName & """}")
        Return marker
    End Function

    <Fact>
    Public Sub NetPluginStartsThroughItsApphostAndLicensedOneStaysBehindTheCheck()
        Dim free As String = InstallNetPlugin("HSPI_FreeNet", "Free Net", "FreeNet", "free")
        Dim paid As String = InstallNetPlugin("HSPI_PaidNet", "Paid Net", "PaidNet", "$10")
        PluginUtil.pluginSetting.AddPlugin("Free Net", "")
        PluginUtil.pluginSetting.AddPlugin("Paid Net", "")

        SyvoNia.Global_Vars2.gHSPI.FindInterfaces(True)
        Dim pi As clsPlugInfo = SyvoNia.Global_Vars2.gHSPI.TifList("Free Net:")
        Assert.Equal("HSPI_FreeNet.exe", pi.FileName)
        Assert.Equal(1, pi.AccessLevel)
        Assert.Equal(2, CType(SyvoNia.Global_Vars2.gHSPI.TifList("Paid Net:"), clsPlugInfo).AccessLevel)

        SyvoNia.Global_Vars2.gHSPI.InitIOPlugins(True, False)
        ' the free one is started (not through mono, which can't run it) and awaited
        ServicesRoot.WaitFor(Function() File.Exists(free))
        Assert.True(PluginUtil.IOobjsPendingGet("FreeNet").IsWaitingToConnect)
        ' the licensed one is not started without a licence
        Thread.Sleep(1000)
        Assert.False(File.Exists(paid))
        Assert.Null(PluginUtil.IOobjsPendingGet("PaidNet"))
    End Sub

    <Fact>
    Public Sub DroppedPluginIsStartedAgain()
        Dim marker As String = InstallNetPlugin("HSPI_HostTest", "Host Test", "HostTest", "free")
        SyvoNia.Global_Vars2.gHSPI.FindInterfaces(True)
        PluginUtil.pluginSetting.AddPlugin("Host Test", "")
        ConnectPlugin()
        Assert.NotNull(PluginUtil.GetPlugin("Host Test"))
        Assert.False(File.Exists(marker))

        ' the connection drops and the program is not running: the check starts it again
        DropPlugin()
        ServicesRoot.WaitFor(Function() PluginUtil.GetPlugin("Host Test").HasNoInterface)
        SyvoNia.Global_Vars2.gHSPI.CheckInterfaces()
        Assert.Null(PluginUtil.GetPlugin("Host Test"))
        ServicesRoot.WaitFor(Function() File.Exists(marker))
        Assert.True(PluginUtil.IOobjsPendingGet("HostTest").IsWaitingToConnect)
    End Sub

    <Fact>
    Public Sub LegacyScriptSetsADeviceValueAndRunsAnEventThroughTheApplicationObject()
        Dim app As HomeSeerAPI.IHSApplication = SyvoNia.Global_Vars2.hsiface
        Dim ref As Integer = app.NewDeviceRef("Legacy lamp")
        Dim evRef As Integer = SyvoNia.Global_Vars2.hsiface.NewEventGetRef("Legacy event", "Tests", "")
        Assert.True(ref > 0 AndAlso evRef > 0)
        Directory.CreateDirectory(Path.Combine(fx.Root, "scripts"))
        File.WriteAllText(Path.Combine(fx.Root, "scripts", "legacy.vb"),
            "Function Run(parm As Object) As Object" & vbLf &
            "    hs.SetDeviceValueByRef(hs.GetDeviceRefByName(""Legacy lamp""), 42, False)" & vbLf &
            "    hs.SetDeviceString(hs.GetDeviceRefByName(""Legacy lamp""), parm, False)" & vbLf &
            "    Return hs.TriggerEvent(""Legacy event"")" & vbLf &
            "End Function" & vbLf)

        Assert.Equal("1", CStr(SyvoNia.Trigger.TriggerRunScript("legacy.vb(""Run"",""forty-two"")", False, 0, "", True)))
        Assert.Equal(42, app.DeviceValue(ref))
        Assert.Equal("forty-two", app.DeviceString(ref))
        Assert.Equal(0, app.TriggerEvent("No such event"))
        Global_Vars2.EventManager.GetEvent("Legacy event").Last_Trigger_Time = Now
        Dim previousEvent As String = "", previousTime As Date
        app.GetPreviousEventRan(previousEvent, previousTime)
        Assert.NotEqual("", previousEvent)
    End Sub
End Class
