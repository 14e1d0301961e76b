using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HSCF.Communication.Scs.Communication.EndPoints.Tcp;
using HSCF.Communication.ScsServices.Service;
using Xunit;

namespace HomeSeer.PluginSdk.Tests
{
    /// <summary>Registers the plugin the way the server does, starts it, and records what it creates.</summary>
    public class RecordingHost : HostBase
    {
        public readonly ManualResetEventSlim Started = new ManualResetEventSlim();
        public IScsServiceClient Client;
        public string RegisteredId, PluginName, Page;
        public bool InitResult;
        public NewDeviceData Device;
        public NewFeatureData Feature;

        public override bool RegisterPlugin(string pluginId, string pluginName)
        {
            RegisteredId = pluginId;
            Client = CurrentClient;
            var plugin = Client.GetClientProxy<IPlugin>();
            PluginName = plugin.Name;
            new Thread(() => { InitResult = plugin.InitIO(); Started.Set(); }).Start();
            return false;
        }

        public override void RegisterFeaturePage(string pluginId, string pageFilename, string linkText) => Page = pluginId + "/" + pageFilename;

        public override int CreateDevice(NewDeviceData deviceData)
        {
            Device = deviceData;
            return 12;
        }

        public override int CreateFeatureForDevice(NewFeatureData featureData)
        {
            Feature = featureData;
            return 13;
        }
    }

    public class LampPlugin : AbstractPlugin
    {
        public override string Id => "LampPlug";
        public override string Name => "Lamp Plugin";

        protected override void Initialize()
        {
            HomeSeerSystem.RegisterFeaturePage(Id, "lamps.html", "Lamps");
            var power = FeatureFactory.CreateFeature(Id).WithName("Power")
                .AddControl(new StatusControl(EControlType.Button) { Label = "On", TargetValue = 100, ControlUse = EControlUse.On })
                .AddGraphic(new StatusGraphic("on.png", 100, "On"));
            var devRef = HomeSeerSystem.CreateDevice(DeviceFactory.CreateDevice(Id).WithName("Lamp").WithFeature(power).PrepareForHs());
            HomeSeerSystem.CreateFeatureForDevice(FeatureFactory.CreateFeature(Id, devRef).WithName("Level")
                .WithMiscFlags(EMiscFlag.ShowValues).WithDefaultValue(5).PrepareForHs());
        }

        protected override void OnShutdown()
        {
        }
    }

    public class PluginConnectTests
    {
        [Fact]
        public void PluginRegistersIsStartedByTheHostCreatesDevicesAndConnectEndsWhenTheHostDrops()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            var port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            var host = new RecordingHost();
            var app = ScsServiceBuilder.CreateService(new ScsTcpEndPoint("127.0.0.1", port));
            app.AddService<IHsController, RecordingHost>(host);
            app.Start();
            try
            {
                var plugin = new LampPlugin();
                var connect = Task.Run(() => plugin.Connect(new[] { $"port={port}" }));

                Assert.True(host.Started.Wait(10000));
                Assert.True(host.InitResult);
                Assert.Equal("LampPlug", host.RegisteredId);
                Assert.Equal("Lamp Plugin", host.PluginName);
                Assert.Equal("LampPlug/lamps.html", host.Page);

                // What the server's CreateDevice reads, with the types it casts to.
                Assert.Equal("Lamp", host.Device.Device[EProperty.Name]);
                Assert.Equal("", host.Device.Device[EProperty.InterfaceInstance]);
                var feature = Assert.Single(host.Device.FeatureData);
                Assert.Equal(ERelationship.Feature, feature[EProperty.Relationship]);
                var controls = (StatusControlCollection)feature[EProperty.StatusControls];
                Assert.Equal("On", controls.Values.Single().GetLabelForValue(100));
                var graphics = (StatusGraphicCollection)feature[EProperty.StatusGraphics];
                Assert.Equal("on.png", graphics[100].Graphic);

                // What CreateFeatureForDevice reads: exactly one parent, the value as a number.
                Assert.Equal(new HashSet<int> { 12 }, (HashSet<int>)host.Feature.Feature[EProperty.AssociatedDevices]);
                Assert.Equal(5d, host.Feature.Feature[EProperty.Value]);
                Assert.Equal((uint)EMiscFlag.ShowValues, host.Feature.Feature[EProperty.Misc]);

                Assert.False(connect.IsCompleted);
                host.Client.Disconnect();
                Assert.True(connect.Wait(5000));
            }
            finally
            {
                app.Stop();
            }
        }

        [Fact]
        public void ConnectReturnsWhenNoHostListens()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            var port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            var connect = Task.Run(() => new LampPlugin().Connect(new[] { "server=127.0.0.1", $"port={port}" }));
            Assert.True(connect.Wait(10000));
        }
    }
}
