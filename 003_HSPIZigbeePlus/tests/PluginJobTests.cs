/*
 * Runs each user-facing job of the plugin end to end. Pages are driven through PostBackProc with
 * the JSON a browser would post, and control and HS events go through the controller's own entry
 * points. Results are read from the fixture's host, the controller's mapping tables or the
 * messages the spy recorded. Work crosses the broker, so results arrive asynchronously and are
 * awaited with WaitFor or WaitForMessage. Tests that check published messages clear Published
 * first, so an earlier test's message cannot satisfy them. Each test imports the device it needs,
 * so it does not rely on another test having run first.
 */
using System.Collections.Generic;
using System.Linq;
using HomeSeer.Jui.Types;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Constants;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Systems;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace HSPI_ZigbeePlus.Tests
{
    /// <summary>
    /// One test per job of the plugin, through its controller and pages, against its own broker and
    /// the bridge stand-in.
    /// </summary>
    [Collection("plugin")]
    public class PluginJobTests
    {
        /// <summary>
        /// IEEE addresses of the simulated devices; Plug is only expected in DeviceMappings once
        /// the inclusion test has let it join.
        /// </summary>
        private const string Light = "0x0017880100000001", Sensor = "0x00158d0000000003", Switch = "0x00158d0000000002", Plug = "0x00158d0000000004";
        private readonly PluginFixture _fx;

        public PluginJobTests(PluginFixture fx)
        {
            _fx = fx;
        }

        /// <summary>
        /// Arguments are read in pairs as key, value; an odd count throws on the missing value. The
        /// user name and the last argument are passed as they stand.
        /// </summary>
        private JObject Post(string page, params string[] keyValues)
        {
            var req = new Dictionary<string, string>();
            for (int i = 0; i < keyValues.Length; i += 2) req[keyValues[i]] = keyValues[i + 1];
            return JObject.Parse(_fx.Controller.PostBackProc(page, JsonConvert.SerializeObject(req), "admin", 1));
        }

        /// <summary>
        /// Returns the first page action with both the given action name and selector, or null if
        /// there is none; the tests use null as the not-yet signal.
        /// </summary>
        private static JToken Action(JObject response, string action, string selector) =>
            response["page_actions"].FirstOrDefault(a => (string)a["action"] == action && (string)a["selector"] == selector);

        /// <summary>
        /// Reimports through the manage-devices page, then returns the server device the mapping
        /// now points at.
        /// </summary>
        private HsDevice Import(string ieee)
        {
            Post("manage-devices.html", "request", "reimport-device", "dev-ieee-address", ieee);
            return _fx.Host.Device(_fx.Controller.DeviceMappings[ieee].HsDeviceRef);
        }

        [Fact]
        public void Start_StatusIsOkWithBrokerClientAndBridgeUp()
        {
            Assert.Equal(EPluginStatus.Ok, _fx.Controller.GetPluginstatus().Status);
            // The pages are expected in this order.
            Assert.Equal(new[] { "add-device.html", "manage-devices.html", "z2m-frontend.html" }, _fx.Host.Pages);
        }

        [Fact]
        public void BridgeDevice_BecomesServerDeviceWithOneFeaturePerExpose()
        {
            var dev = Import(Light);

            Assert.Equal("Kitchen light", dev.Name);
            Assert.Equal(Light, dev.PlugExtraData["ieee_address"]);
            // Sorted so the check does not depend on the order in which features are created.
            Assert.Equal(new[] { "Availability", "Brightness", "Color", "Color Temp", "Link Quality", "Scenes", "State", "X", "Y" },
                dev.Features.Select(f => f.Name).OrderBy(n => n));
            var state = _fx.Host.Feature(dev.Ref, "State");
            // Labels are compared in the order of the feature's controls.
            Assert.Equal(new[] { "Off", "On", "Toggle" }, _fx.Host.Controls[state.Ref].Select(c => c.Label));
        }

        [Fact]
        public void StateMessage_UpdatesFeatureValues()
        {
            var dev = Import(Sensor);

            // The poll makes the bridge publish the device's state, which comes back as values.
            _fx.Controller.PollDevice(Sensor);

            // Battery is awaited as the sign that the state message arrived; the other values are
            // then asserted directly.
            PluginFixture.WaitFor(() => _fx.Host.Feature(dev.Ref, "Battery").Value == 87);
            Assert.Equal(70.7, _fx.Host.Feature(dev.Ref, "Temperature").Value);
            Assert.Equal(48, _fx.Host.Feature(dev.Ref, "Humidity").Value);
        }

        [Fact]
        public void ControlEvent_PublishesSetMessageAndNewStateComesBack()
        {
            var dev = Import(Light);
            var state = _fx.Host.Feature(dev.Ref, "State");
            var picker = _fx.Host.Feature(dev.Ref, "Color");
            // Cleared so WaitForMessage only sees messages caused by this test.
            _fx.Published.Clear();

            _fx.Controller.ControlDevices(new List<ControlEvent> { new ControlEvent(state.Ref) { ControlValue = 1 } });

            // The set message is checked first; the feature value only changes once the bridge
            // publishes the new state, so it is awaited.
            Assert.Equal("{\"state\":\"ON\"}", _fx.WaitForMessage($"zigbee2mqtt/{Light}/set"));
            PluginFixture.WaitFor(() => state.Value == 1);

            _fx.Published.Clear();
            _fx.Controller.ControlDevices(new List<ControlEvent> { new ControlEvent(picker.Ref) { ControlString = "FF0000" } });

            var set = JObject.Parse(_fx.WaitForMessage($"zigbee2mqtt/{Light}/set"));
            // "FF0000" is full red; this light's picker is expected to send xy colour coordinates
            // and brightness 254, the top of its 0 to 254 range.
            Assert.Equal(0.7006, (double)set["color"]["x"]);
            Assert.Equal(0.2993, (double)set["color"]["y"]);
            Assert.Equal(254, (double)set["brightness"]);
            // The X feature follows once the bridge echoes the new colour.
            PluginFixture.WaitFor(() => _fx.Host.Feature(dev.Ref, "X").Value == 0.7006);
        }

        [Fact]
        public void RenameOnServer_RenamesOnBridge()
        {
            var dev = Import(Sensor);
            // The properties are changed on the device first, then the config-change event below
            // tells the plugin.
            dev.SetPropertyByType(EProperty.Name, "Lamp");
            dev.SetPropertyByType(EProperty.Location, "Kitchen");
            dev.SetPropertyByType(EProperty.Location2, "Ground");

            _fx.Controller.HsEvent(HSEvent.CONFIG_CHANGE, new object[] { HSEvent.CONFIG_CHANGE, 0, 0, dev.Ref, (int)EConfigChangeAction.Change, "Name:Lamp#Location:Kitchen#Location2:Ground#" });

            // The bridge name is built as Location2, Location, Name, giving "Ground Kitchen Lamp";
            // the bridge client's device list is awaited first, then the mapping that follows it.
            PluginFixture.WaitFor(() => _fx.Controller.Zigbee2MqttClient.Devices.Any(d => d.FriendlyName == "Ground Kitchen Lamp"));
            PluginFixture.WaitFor(() => _fx.Controller.DeviceMappings[Sensor].FriendlyName == "Ground Kitchen Lamp");
            Assert.Equal("Ground Kitchen Lamp", _fx.Controller.DeviceMappings[Sensor].Name);
        }

        [Fact]
        public void InclusionPage_PermitsJoinAndCreatesTheJoinedDevice()
        {
            var load = Post("add-device.html", "request", "load-page");
            Assert.NotNull(Action(load, "show", "#stepper-content"));

            var start = Post("add-device.html", "request", "start-pairing");
            // Starting pairing is expected to answer with a callback action and to turn permit
            // join on.
            Assert.NotNull(Action(start, "callback", "500"));
            Assert.True(_fx.Controller.Zigbee2MqttClient.BridgeInfo.PermitJoin);

            // The page polls the logs until the joined device has been interviewed.
            JObject logs = null;
            // The response is assigned inside the lambda so the last one, which has next_step, can
            // be inspected afterwards.
            PluginFixture.WaitFor(() => Action(logs = Post("add-device.html", "request", "get-logs"), "next_step", "#process-stepper") != null);
            Assert.Equal(Plug, (string)Action(logs, "set_value", "#device-ieee-address")["value"]);
            Assert.Equal("Simulated SIM-PLUG-1", (string)Action(logs, "set_value", "#devicename-input")["value"]);
            // Join is expected to close again once the device is mapped.
            PluginFixture.WaitFor(() => !_fx.Controller.Zigbee2MqttClient.BridgeInfo.PermitJoin && _fx.Controller.DeviceMappings.ContainsKey(Plug));

            // Name and both locations are posted; the bridge name is again built as Location2,
            // Location, Name.
            var config = Post("add-device.html", "request", "config-device", "dev-ieee-address", Plug, "dev-name", "Plug", "dev-loc1", "Office", "dev-loc2", "First");

            Assert.NotNull(Action(config, "next_step", "#process-stepper"));
            var dev = _fx.Host.Device(_fx.Controller.DeviceMappings[Plug].HsDeviceRef);
            Assert.Equal(("Plug", "Office", "First"), (dev.Name, dev.Location, dev.Location2));
            PluginFixture.WaitFor(() => _fx.Controller.DeviceMappings[Plug].FriendlyName == "First Office Plug");
        }

        [Fact]
        public void RemoveDevice_RemovesFromNetworkAndServer()
        {
            int devRef = Import(Switch).Ref;

            // Neither force removal nor blocking a rejoin is requested.
            var response = Post("manage-devices.html", "request", "remove-device", "dev-ieee-address", Switch, "force-remove", "false", "block-joining", "false");

            Assert.Equal("Successfully removed device.", (string)response["response"]);
            Assert.False(_fx.Controller.DeviceMappings.ContainsKey(Switch));
            Assert.Null(_fx.Host.Device(devRef));
        }

        [Fact]
        public void Group_BecomesServerDeviceAndRecallsScenes()
        {
            // The group is addressed by its id "1".
            Post("manage-devices.html", "request", "reimport-group", "group-id", "1");
            var dev = _fx.Host.Device(_fx.Controller.GroupMappings["1"].HsDeviceRef);
            Assert.Equal("Living room", dev.Name);
            var scenes = _fx.Host.Feature(dev.Ref, "Scenes");
            // The control with target value 3 is expected to carry the scene name.
            Assert.Equal("Evening", _fx.Host.Controls[scenes.Ref].Single(c => c.TargetValue == 3).Label);
            _fx.Published.Clear();

            _fx.Controller.ControlDevices(new List<ControlEvent> { new ControlEvent(scenes.Ref) { ControlValue = 3 } });

            // A group's set topic uses its friendly name, whereas device topics use the IEEE
            // address.
            Assert.Equal("{\"scene_recall\":3}", _fx.WaitForMessage("zigbee2mqtt/Living room/set"));
            // The scene value is set once the bridge reports the recall back.
            PluginFixture.WaitFor(() => scenes.Value == 3);
        }

        [Fact]
        public void SceneRecalledOnDevice_SetsScenesFeature()
        {
            var scenes = _fx.Host.Feature(Import(Light).Ref, "Scenes");

            _fx.Controller.ControlDevices(new List<ControlEvent> { new ControlEvent(scenes.Ref) { ControlValue = 1 } });

            // Scene 1 on a device is awaited the same way, from the bridge's report.
            PluginFixture.WaitFor(() => scenes.Value == 1);
        }

        [Fact]
        public void PollTimer_PollsEachMappedDevice()
        {
            // Copied to a list so the loop below walks a fixed set of addresses.
            var mapped = _fx.Controller.DeviceMappings.Keys.ToList();
            _fx.Published.Clear();

            _fx.Controller.PollInXMs(10);

            // WaitForMessage fails on timeout, so every mapped device must receive a get message.
            foreach (var ieee in mapped) _fx.WaitForMessage($"zigbee2mqtt/{ieee}/get");
        }

        [Fact]
        public void UpdateStatusNow_PollsTheRefsDevice()
        {
            var dev = Import(Sensor);
            _fx.Published.Clear();

            // A known device ref gives Ok and publishes a get for that device.
            Assert.Equal(EPollResponse.Ok, _fx.Controller.UpdateStatusNow(dev.Ref));

            _fx.WaitForMessage($"zigbee2mqtt/{Sensor}/get");
            // A ref with no device gives NotFound.
            Assert.Equal(EPollResponse.NotFound, _fx.Controller.UpdateStatusNow(99999));
        }

        [Fact]
        public void FrontEndPage_PointsAtBridgeFrontEnd()
        {
            var response = Post("z2m-frontend.html", "request", "load-page", "hostname", "127.0.0.1");

            // The iframe address is built from the hostname the page posted.
            Assert.Equal("http://127.0.0.1:8080", (string)Action(response, "set_src_attr", "#z2m-frontend-iframe")["value"]);
        }

        [Fact]
        public void SettingsPage_SavesToIni()
        {
            // The page posted holds only the changed views, as the settings page sends them.
            var delta = PageFactory.CreateSettingsPage("zigbee-general", "General").Page;
            delta.AddView(new InputView("poll-interval", "", "10", EInputType.Number));
            // Index 1 selects Mired in the list.
            delta.AddView(new SelectListView("color-temperature-unit", "", new List<string> { "Kelvin", "Mired" }, ESelectListType.DropDown, 1));

            Assert.True(_fx.Controller.SaveJuiSettingsPage(delta));

            // Poll interval is saved under the GENERAL section of ZigbeePlus.ini.
            Assert.Equal("10", _fx.Host.Ini["ZigbeePlus.ini|GENERAL|poll_interval"]);
            // The settings pages built afterwards are expected to show the saved value.
            Assert.Contains(_fx.Controller.GetJuiSettingsPages()[0].Views, v => v.Id == "poll-interval" && ((InputView)v).Value == "10");
        }
    }
}
