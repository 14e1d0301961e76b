/*
 * Runs the Zigbee2MqttNet client end to end. Each test starts a BridgeRig and uses the client it
 * holds. It either reads the client's cached BridgeInfo, Devices and Groups, or sends a request
 * and awaits the matching event args through WaitFor before asserting on them. Every rig is
 * disposed by its using declaration when the test ends, so no state carries from one test to the
 * next. Failing paths are covered as well: bridge error replies surface as RequestFailedException,
 * and a bridge that has stopped surfaces as TimeoutException.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;
using Zigbee2MqttNet.Events;
using Zigbee2MqttNet.Models;
using Zigbee2MqttNet.Models.Devices;
using Zigbee2MqttNet.Models.Devices.Exposes;

namespace Zigbee2MqttNet.Tests
{
    /// <summary>
    /// The client's jobs against the bridge stand-in over a real broker.
    /// </summary>
    public class Zigbee2MqttClientTests
    {
        private const string Light = "0x0017880100000001", Switch = "0x00158d0000000002", Sensor = "0x00158d0000000003";

        [Fact]
        public async Task FollowsBridgeStateAndInfo()
        {
            using var rig = await BridgeRig.StartAsync();
            var c = rig.Client;
            Assert.True(c.IsConnected);
            // The predicate accepts any bridge state, so this checks that the first state event
            // WaitFor yields is "online".
            Assert.Equal("online", (await rig.WaitFor<BridgeStateEventArgs>(e => true)).State);
            Assert.Equal("2.4.0", c.BridgeInfo.Version);
            Assert.Equal(6754, c.BridgeInfo.Network.PanId);
            Assert.Equal("0x00124b0000000000", c.BridgeInfo.Coordinator.IeeeAddress);
            Assert.True(c.BridgeInfo.Config.AvailabilityEnabled);
            Assert.Equal(8080, c.BridgeInfo.Config.Frontend.Port);
            Assert.Equal("disable", c.BridgeInfo.Config.Advanced.LastSeen);
            Assert.False(c.BridgeInfo.PermitJoin);
        }

        [Fact]
        public void BridgeConfigWithNullAvailabilityHasItDisabled()
        {
            var config = JsonConvert.DeserializeObject<BridgeConfig>("{ availability: null }", new BridgeConfigJsonConverter());
            Assert.False(config.AvailabilityEnabled);
        }

        [Fact]
        public async Task ReadsDeviceAndGroupListsWithExposes()
        {
            using var rig = await BridgeRig.StartAsync();
            var c = rig.Client;
            // Four devices in all: the coordinator, whose Definition is null, plus the three
            // addresses above.
            Assert.Equal(4, c.Devices.Count);
            Assert.Null(c.Devices.Single(d => d.Type == "Coordinator").Definition);

            var light = c.Devices.Single(d => d.IeeeAddress == Light);
            Assert.Equal("Kitchen light", light.FriendlyName);
            Assert.Equal("Reading", light.Endpoints["11"].Scenes.Single(s => s.Id == 1).Name);
            var specific = Assert.IsType<ExposeSpecific>(light.Definition.Exposes[0]);
            // Both assertions pass against the same Type only if LIGHT and Light share one
            // underlying enum value.
            Assert.Equal(EExposeType.LIGHT, specific.Type);
            Assert.Equal(EExposeType.Light, specific.Type);
            var state = Assert.IsType<ExposeBinary>(specific.Features.Single(f => f.Property == "state"));
            Assert.Equal("ON", state.ValueOn);
            Assert.Equal("TOGGLE", state.ValueToggle);
            Assert.True(state.IsWritable() && state.IsReadable() && state.IsPublished());
            var brightness = Assert.IsType<ExposeNumeric>(specific.Features.Single(f => f.Property == "brightness"));
            Assert.Equal(254, brightness.ValueMax);
            var color = Assert.IsType<ExposeComposite>(specific.Features.Single(f => f.Property == "color"));
            // Composite features keep their order: x then y, both numeric.
            Assert.Equal(new[] { "x", "y" }, color.Features.Select(f => f.Property));
            Assert.All(color.Features, f => Assert.IsType<ExposeNumeric>(f));
            var lqi = Assert.IsType<ExposeNumeric>(light.Definition.Exposes[1]);
            Assert.True(lqi.IsPublished());
            Assert.False(lqi.IsWritable() || lqi.IsReadable());

            var sw = c.Devices.Single(d => d.IeeeAddress == Switch);
            Assert.Equal(EExposeType.SWITCH, sw.Definition.Exposes[0].Type);
            // Enum values are compared in order, so the list must stay off, on, toggle, previous.
            Assert.Equal(new[] { "off", "on", "toggle", "previous" }, Assert.IsType<ExposeEnum>(sw.Definition.Exposes[1]).Values);
            var temperature = Assert.IsType<ExposeNumeric>(c.Devices.Single(d => d.IeeeAddress == Sensor).Definition.Exposes[0]);
            Assert.Equal("°C", temperature.Unit);
            Assert.False(temperature.IsWritable());

            var group = Assert.Single(c.Groups);
            Assert.Equal("1", group.Id);
            Assert.Equal("Living room", group.FriendlyName);
            // Members are checked in order. The first member's endpoint is the number 11, while
            // the light's Endpoints dictionary is keyed by the string "11".
            Assert.Equal(new[] { Light, Switch }, group.Members.Select(m => m.IeeeAddress));
            Assert.Equal(11, group.Members[0].Endpoint);
            Assert.Equal("Evening", group.Scenes.Single().Name);
        }

        [Fact]
        public async Task PermitJoinLetsADeviceJoinAndBeInterviewed()
        {
            using var rig = await BridgeRig.StartAsync();
            rig.Client.PermitJoin(true, 240);
            // The steps run in a fixed order: a Joined event for the new address, then a
            // successful Interview carrying its definition, then a device list in which it has
            // InterviewCompleted set.
            var joined = await rig.WaitFor<DeviceEventEventArgs>(e => e.Event.Type == EEventType.Joined);
            Assert.Equal("0x00158d0000000004", joined.Event.Data.IeeeAddress);
            var interview = await rig.WaitFor<DeviceEventEventArgs>(e => e.Event.Type == EEventType.Interview && e.Event.Data.Status == "successful");
            Assert.Equal("SIM-PLUG-1", interview.Event.Data.DeviceDefinition.Model);
            Assert.IsType<ExposeSpecific>(interview.Event.Data.DeviceDefinition.Exposes[0]);
            await rig.WaitFor<DeviceDefinitionListEventArgs>(e => e.Devices.Any(d => d.IeeeAddress == "0x00158d0000000004" && d.InterviewCompleted));
            // WaitUntil polls the cached BridgeInfo, which must show joining open with a positive
            // timeout.
            await BridgeRig.WaitUntil(() => rig.Client.BridgeInfo.PermitJoin && rig.Client.BridgeInfo.PermitJoinTimeout > 0);

            // PermitJoin(false) is called with no timeout argument, and BridgeInfo.PermitJoin must
            // then turn false.
            rig.Client.PermitJoin(false);
            await BridgeRig.WaitUntil(() => !rig.Client.BridgeInfo.PermitJoin);
        }

        [Fact]
        public async Task RenameChangesTheFriendlyName()
        {
            using var rig = await BridgeRig.StartAsync();
            rig.Client.RenameDevice(Switch, "Porch switch");
            await rig.WaitFor<DeviceDefinitionListEventArgs>(e => e.Devices.Single(d => d.IeeeAddress == Switch).FriendlyName == "Porch switch");
            // After the rename, availability is reported under the new friendly name rather than
            // under the address.
            await rig.WaitFor<DeviceAvailabilityEventArgs>(e => e.DeviceFriendlyName == "Porch switch" && e.State == "online");
        }

        [Fact]
        public async Task RemoveDropsTheDeviceFromDevicesAndGroups()
        {
            using var rig = await BridgeRig.StartAsync();
            rig.Client.RemoveDevice(Switch);
            await rig.WaitFor<DeviceDefinitionListEventArgs>(e => e.Devices.All(d => d.IeeeAddress != Switch));
            await rig.WaitFor<GroupDefinitionListEventArgs>(e => e.Groups.Single().Members.Count == 1);
        }

        [Fact]
        public async Task CommandChangesStateAndPollReadsIt()
        {
            using var rig = await BridgeRig.StartAsync();
            rig.Client.SendDeviceCommand(Light, new Dictionary<string, object>
            {
                { "state", "ON" }, { "brightness", 127 }, { "color", new Dictionary<string, object> { { "x", 0.3 }, { "y", 0.25 } } }
            });
            var update = await rig.WaitFor<DeviceUpdateEventArgs>(e => e.DeviceFriendlyName == "Kitchen light");
            Assert.Equal("ON", update.Values["state"]);
            // Integers come back as long (127L) and nested objects as JObject, because Values
            // holds JSON-converted values, not the sent types.
            Assert.Equal(127L, update.Values["brightness"]);
            Assert.Equal(0.25, ((JObject)update.Values["color"]).Value<double>("y"));
            // color_temp was not sent, yet it appears in the update, so the update carries device
            // state beyond the command.
            Assert.Equal(370L, update.Values["color_temp"]);

            rig.Client.SendDeviceCommand("Living room", new Dictionary<string, object> { { "state", "TOGGLE" } });
            // A command sent to the group name "Living room" shows up as an update of the member
            // named "Hall switch", whose state becomes ON.
            await rig.WaitFor<DeviceUpdateEventArgs>(e => e.DeviceFriendlyName == "Hall switch" && (string)e.Values["state"] == "ON");

            // A poll lists the properties to read, each with an empty string value. The answer
            // arrives as an ordinary update: 21.5 as a double.
            rig.Client.PollDevice("Bath sensor", new Dictionary<string, string> { { "temperature", "" } });
            var sensor = await rig.WaitFor<DeviceUpdateEventArgs>(e => e.DeviceFriendlyName == "Bath sensor");
            Assert.Equal(21.5, sensor.Values["temperature"]);
        }

        [Fact]
        public async Task ReportsAvailability()
        {
            using var rig = await BridgeRig.StartAsync();
            await rig.WaitFor<DeviceAvailabilityEventArgs>(e => e.DeviceFriendlyName == "Kitchen light" && e.State == "online");
            await rig.WaitFor<DeviceAvailabilityEventArgs>(e => e.DeviceFriendlyName == "Bath sensor" && e.State == "offline");
        }

        [Fact]
        public async Task RelaysBridgeLoggingAtTheSetLevel()
        {
            using var rig = await BridgeRig.StartAsync();
            rig.Client.SetLogLevel(ELogLevel.Warn);
            // ELogLevel.Warn is reported back by the bridge as the string "warning".
            await BridgeRig.WaitUntil(() => rig.Client.BridgeInfo.LogLevel == "warning");
            rig.Client.PermitJoin(false);
            // Writing temperature on the sensor makes the bridge log an error that names the
            // property.
            rig.Client.SendDeviceCommand("Bath sensor", new Dictionary<string, object> { { "temperature", 30 } });
            var error = await rig.WaitFor<ServerLoggingEventArgs>(e => e.LogEntry.Level == ELogLevel.Error);
            Assert.Contains("temperature", error.LogEntry.Message);
            // The info line about closing joining, sent before the error, stays below the level.
            Assert.DoesNotContain(rig.Recorded<ServerLoggingEventArgs>(), e => e.LogEntry.Level == ELogLevel.Info);
        }

        [Fact]
        public async Task ReportsSceneRecall()
        {
            using var rig = await BridgeRig.StartAsync();
            rig.Client.SendDeviceCommand("Living room", new Dictionary<string, object> { { "scene_recall", 3 } });
            var recall = await rig.WaitFor<SceneRecallEventArgs>(e => true);
            Assert.Equal("Living room", recall.FriendlyName);
            // Sending scene_recall 3 to the group raises SceneRecallEventArgs with the group's
            // name and scene id 3, not a device update.
            Assert.Equal(3, recall.SceneId);
        }

        [Fact]
        public async Task ErrorResponsesThrowRequestFailed()
        {
            using var rig = await BridgeRig.StartAsync();
            // Assert.Throws is synchronous, so RenameDevice blocks until the bridge replies. The
            // error text names the unknown address.
            var unknown = Assert.Throws<RequestFailedException>(() => rig.Client.RenameDevice("0x00000000deadbeef", "Nobody"));
            Assert.Contains("0x00000000deadbeef", unknown.Message);
            // The offline sensor cannot answer a leave request: only a forced removal succeeds.
            var offline = Assert.Throws<RequestFailedException>(() => rig.Client.RemoveDevice(Sensor));
            Assert.Contains("leave", offline.Message);
            // With force: true the removal succeeds, and the sensor leaves the device list.
            rig.Client.RemoveDevice(Sensor, force: true);
            await rig.WaitFor<DeviceDefinitionListEventArgs>(e => e.Devices.All(d => d.IeeeAddress != Sensor));
        }
    }

    /// <summary>
    /// Apart from the other tests, so that its 30 s wait runs beside them.
    /// </summary>
    public class Zigbee2MqttClientTimeoutTests
    {
        [Fact]
        public async Task RequestWithoutBridgeTimesOut()
        {
            using var rig = await BridgeRig.StartAsync();
            await rig.Bridge.StopAsync();
            // Once the bridge stops, the client must see an offline state event before
            // IsBridgeOnline turns false.
            await rig.WaitFor<BridgeStateEventArgs>(e => e.State == "offline");
            Assert.False(rig.Client.IsBridgeOnline);
            // PermitJoin blocks until it gives up and throws TimeoutException, whose message
            // contains "hs-1".
            var ex = Assert.Throws<TimeoutException>(() => rig.Client.PermitJoin(true, 60));
            Assert.Contains("hs-1", ex.Message);
        }
    }
}
