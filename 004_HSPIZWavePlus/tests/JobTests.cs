/*
 * Runs the plugin end to end against a mock Z-Wave JS server through the shared ZWaveFixture, with
 * the fake host standing in for the server. Each test drives one function the way a user or the
 * host would: page posts, control events, host events or commands sent to the mock. It then reads
 * the result back from the fake host's items and INI, or from the network's device mappings. Node
 * changes arrive asynchronously, so most checks poll through ZWaveFixture.WaitFor. All tests share
 * one network and host.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Systems;
using HSPI_ZWavePlus.Events;
using Xunit;

namespace HSPI_ZWavePlus.Tests
{
    /// <summary>
    /// One test per job, through the plugin's own code against the mock controller and its nodes
    /// (2 binary switch, 3 multilevel switch, 4 multilevel sensor with an indicator, 5 door lock).
    /// </summary>
    [Collection("zwave")]
    public class JobTests
    {
        /// <summary>
        /// Z-Wave command class ids, passed with a node id to the fixture's Feature lookup.
        /// </summary>
        private const int BinarySwitch = 37, MultilevelSensor = 49, Configuration = 112, Indicator = 135;
        private readonly ZWaveFixture _f;

        public JobTests(ZWaveFixture fixture)
        {
            // xUnit builds a new instance for each test, so EnsureDevices runs before every test,
            // after whatever the previous test changed.
            _f = fixture;
            _f.EnsureDevices();
        }

        [Fact]
        public void Starting_a_network_creates_devices_for_the_mock_nodes()
        {
            // Superset, not equality: the host may hold more nodes, such as node 6 once the
            // inclusion test has run.
            var nodes = _f.Host.Devices.Where(d => d.Interface == "ZWavePlus").Select(d => d.PlugExtraData.GetNamed("node_id")).ToList();
            Assert.Superset(new HashSet<string> { "2", "3", "4", "5" }, new HashSet<string>(nodes));
            Assert.All(_f.Host.Devices, d => Assert.Equal(_f.Network.ZWaveHomeIdAsHex, d.PlugExtraData.GetNamed("home_id")));
            Assert.NotNull(_f.Feature(2, BinarySwitch));
            Assert.NotNull(_f.Feature(4, MultilevelSensor));
        }

        [Fact]
        public void A_value_report_changes_the_feature()
        {
            // The node reports Celsius; the host's scale is Fahrenheit (its settings.ini default).
            _f.Send("sensor 4 25");
            // 25 °C is 25 * 9 / 5 + 32 = 77 °F.
            Assert.True(ZWaveFixture.WaitFor(() => _f.Feature(4, MultilevelSensor).Value == 77.0, 20));
        }

        [Fact]
        public void A_report_after_a_server_restart_changes_the_feature()
        {
            // Restarting the mock drops the plugin's connection, so this checks that reports are
            // applied again after reconnecting; 35 °C arrives as 95 °F.
            _f.RestartMock();
            // Reports sent before the plugin has reconnected are lost, so the report is sent again until it arrives.
            Assert.True(ZWaveFixture.WaitFor(() => { _f.Send("sensor 4 35"); return _f.Feature(4, MultilevelSensor).Value == 95.0; }, 60));
        }

        [Fact]
        public void A_control_event_sets_the_node_value_and_the_report_comes_back()
        {
            var feature = _f.Feature(2, BinarySwitch);
            // Toggles away from the current value, so the wait can only pass once the node has
            // answered, whatever state earlier tests left.
            var target = feature.Value == 255 ? 0 : 255;
            _f.Plugin.ControlDevices(new List<ControlEvent> { new ControlEvent(feature.Ref) { ControlValue = target } });
            Assert.True(ZWaveFixture.WaitFor(() => _f.Feature(2, BinarySwitch).Value == target, 20));
        }

        [Fact]
        public void Reimporting_an_existing_device_renews_its_extra_data()
        {
            // DeviceMappings is indexed by node id; node 2 is the binary switch.
            var mapping = _f.Network.DeviceMappings[2];
            var stale = new PlugExtraData();
            stale.AddNamed("home_id", mapping.ZWaveHomeIdAsHex);
            stale.AddNamed("node_id", "2");
            // Replaces the extra data with only the ids, so is_listening comes back only if the
            // reimport rewrites it.
            _f.HS.UpdatePropertyByRef(mapping.HsDeviceRef, EProperty.PlugExtraData, stale);
            var res = _f.Post("manage-devices.html", new { request = "reimport-device", home_id = mapping.ZWaveHomeIdAsHex, node_id = "2" });
            Assert.Contains("have been created or updated", res.ToString());
            Assert.Equal("True", _f.Host.Items[mapping.HsDeviceRef].PlugExtraData.GetNamed("is_listening"));
        }

        [Fact]
        public void Converting_all_legacy_devices_takes_over_a_legacy_device()
        {
            var homeId = _f.Network.ZWaveHomeIdAsHex;
            // Deleting node 3's plugin device first leaves the node without one, so the legacy
            // device is the one conversion can match.
            _f.HS.DeleteDevice(_f.Network.DeviceMappings[3].HsDeviceRef);
            // The address homeId-3 on the "Z-Wave" interface is the HOMEID-NODE form the legacy
            // lookup parses.
            var legacyRef = _f.HS.CreateDevice(DeviceFactory.CreateDevice("Z-Wave").WithName("Dimmer").WithAddress(homeId + "-3").PrepareForHs());
            var res = _f.Post("manage-devices.html", new { request = "convert-all-legacy-devices", home_id = homeId, confirmed = "true" });
            Assert.Contains("1 legacy device has been converted", res.ToString());
            // The legacy ref itself now carries node 3's extra data, which shows the device was
            // taken over rather than recreated.
            Assert.Equal("3", _f.Host.Items[legacyRef].PlugExtraData.GetNamed("node_id"));
        }

        [Fact]
        public void Polling_a_feature_asks_the_node()
        {
            Assert.Equal(EPollResponse.Ok, _f.Plugin.UpdateStatusNow(_f.Feature(2, BinarySwitch).Ref));
        }

        [Fact]
        public void Inclusion_adds_the_node_and_its_device()
        {
            // The mock is sent "pending 6" before inclusion starts; 6 is the node id that the
            // config-device step names later.
            _f.Send("pending 6");
            var start = _f.Post("add-device.html", new { request = "start-include", network_id = _f.Network.Id, strategy = "2" });
            Assert.DoesNotContain("did not start", start.ToString());
            // Inclusion status is read by posting get-include-status until it reports SUCCEEDED.
            Assert.True(ZWaveFixture.WaitFor(() => _f.Post("add-device.html", new { request = "get-include-status" }).ToString().Contains("SUCCEEDED"), 60));
            // Names and places the new node's device; the check below finds it by node id and
            // name.
            _f.Post("add-device.html", new { request = "config-device", dev_node_id = "6", dev_name = "Lamp", dev_loc1 = "Hall", dev_loc2 = "Ground" });
            Assert.Contains(_f.Host.Devices, d => d.PlugExtraData.GetNamed("node_id") == "6" && d.Name == "Lamp");
        }

        [Fact]
        public void Exclusion_starts_and_is_aborted()
        {
            _f.Post("remove-device.html", new { request = "start-exclude", network_id = _f.Network.Id });
            Assert.True(ZWaveFixture.WaitFor(() => _f.Post("remove-device.html", new { request = "get-exclude-status" }).ToString().Contains("Exclusion process started"), 20));
            // The abort is sent only after the status shows exclusion started, so it stops a
            // running process.
            _f.Post("remove-device.html", new { request = "abort-exclude" });
            Assert.Contains("ABORTED", _f.Post("remove-device.html", new { request = "get-exclude-status" }).ToString());
        }

        [Fact]
        public void The_on_button_of_an_indicator_sets_the_node()
        {
            var feature = _f.Feature(4, Indicator);
            _f.Plugin.ControlDevices(new List<ControlEvent> { new ControlEvent(feature.Ref) { ControlValue = 255 } });
            // The node sends no report of its own, so it is polled.
            Assert.True(ZWaveFixture.WaitFor(() => _f.Plugin.UpdateStatusNow(feature.Ref) == EPollResponse.Ok && _f.Feature(4, Indicator).Value == 255, 20));
        }

        [Fact]
        public void A_config_parameter_is_set_and_read_back()
        {
            var homeId = _f.Network.ZWaveHomeIdAsHex;
            // Uses node 2, parameter 1 and value 2, and the read must return it. A node that does
            // not exist (99) gives -1.
            Assert.True(_f.Plugin.SetConfigParameterValue(homeId, 2, 1, 2));
            Assert.Equal(2, _f.Plugin.GetConfigParameterValue(homeId, 2, 1));
            Assert.Equal(-1, _f.Plugin.GetConfigParameterValue(homeId, 99, 1));
        }

        [Fact]
        public void A_lock_code_is_created_with_its_alias()
        {
            _f.Post("manage-locks.html", new { request = "create-code", home_id = _f.Network.ZWaveHomeIdAsHex, node_id = "5", code_id = "1", code_value = "1234", alias = "Front door" });
            // GetAllUserCodes runs on a pool thread and is blocked on, keeping the test
            // synchronous. The result is indexed by code id.
            var codes = Task.Run(() => _f.Network.DeviceMappings[5].GetAllUserCodes()).GetAwaiter().GetResult();
            Assert.Equal("1234", codes[1].Code);
            Assert.Equal("Front door", codes[1].Alias);
        }

        [Fact]
        public void An_association_is_added_through_the_page()
        {
            var homeId = _f.Network.ZWaveHomeIdAsHex;
            // The three posts follow the page's order: pick the source "2_0", pick group 2, then
            // add node 3 to that group.
            _f.Post("manage-associations.html", new { request = "source-device-selected", home_id = homeId, src_device = "2_0" });
            _f.Post("manage-associations.html", new { request = "group-selected", home_id = homeId, src_device = "2_0", group = "2" });
            _f.Post("manage-associations.html", new { request = "start-adding-removing", home_id = homeId, src_device = "2_0", group = "2", add = "true", dest_devices = "3" });
            // Read straight from node 2's mapping for endpoint 0, so the check does not depend on
            // the page's output.
            var associations = Task.Run(() => _f.Network.DeviceMappings[2].GetAllAssociations(0)).GetAwaiter().GetResult();
            Assert.Contains(associations, a => a.GroupId == 2 && a.Destinations.Any(d => d.nodeId == 3));
        }

        [Fact]
        public void Network_settings_are_saved_without_a_restart_when_the_server_address_stays()
        {
            var n = _f.Network;
            // The IP address and ws port are posted unchanged, while the name and UI port change.
            _f.Post("settings.html", new { request = "save-zwavejs-settings", network_id = n.Id, network_name = "Upstairs", external = "True",
                ip_address = n.ZWaveJsIpAddress, ws_port = n.ZWaveJsWsPort.ToString(), ui_port = "8099", show_front_end = "False" });
            // Settings land in the plugin INI section named after the network id.
            var ini = _f.Host.Section("ZWavePlus.ini", "NETWORK_CONTROLLER_" + n.Id);
            Assert.Equal("Upstairs", ini["friendly_name"]);
            Assert.Equal("8099", ini["ui_port"]);
            // The client is still initialized right after saving.
            Assert.True(n.ZWaveJsClientInitialized);
        }

        [Fact]
        public void Adding_a_network_with_a_port_that_is_no_number_reports_the_failure()
        {
            // The ws_port "x" is not a number, so adding the network must fail.
            _f.Post("add-network.html", new { request = "add-network", network_name = "Spare", external = "True", ip_address = "127.0.0.1", ws_port = "x", ui_port = "8091" });
            try
            {
                // The failure is reported through get-status, which is polled until the message
                // appears.
                Assert.True(ZWaveFixture.WaitFor(() => _f.Post("add-network.html", new { request = "get-status" }).ToString().Contains("Failed to add a new Z-Wave JS Network"), 20));
            }
            finally
            {
                // Deletes any network named Spare even when the assertion fails, so later tests do
                // not see it.
                foreach (var spare in _f.Plugin.AllNetworkControllers.Where(n => n.FriendlyName == "Spare").ToList())
                    _f.Plugin.DeleteNetworkController(spare.Id);
            }
        }

        [Fact]
        public void Rebuilding_the_routes_runs_to_completion()
        {
            // Starts a route rebuild by posting start-func with rebuild-routes, then follows it
            // through get-func-status.
            _f.Post("adv-controller-functions.html", new { request = "start-func", network_id = _f.Network.Id, controller_func = "rebuild-routes" });
            Assert.True(ZWaveFixture.WaitFor(() => _f.Post("adv-controller-functions.html", new { request = "get-func-status" }).ToString().Contains("Rebuild Routes COMPLETED"), 60));
        }

        [Fact]
        public void The_device_config_page_lists_the_config_parameter()
        {
            // "LED mode" is expected among node 2's configuration parameters on its device page.
            var page = _f.Plugin.GetDeviceConfigPage(_f.Network.DeviceMappings[2].HsDeviceRef);
            Assert.Contains("LED mode", page);
        }

        [Fact]
        public void Renaming_the_device_on_the_server_renames_the_node()
        {
            var devRef = _f.Network.DeviceMappings[3].HsDeviceRef;
            // Only the host-side name changes here; the node is expected to follow once the
            // CONFIG_CHANGE event below reports the edit.
            _f.HS.UpdatePropertyByRef(devRef, EProperty.Name, "Dimmer");
            _f.Plugin.HsEvent(HomeSeer.PluginSdk.Constants.HSEvent.CONFIG_CHANGE,
                new object[] { 0, 0, "", devRef, (int)EConfigChangeAction.DeviceEdit, "Name changed" });
            Assert.True(ZWaveFixture.WaitFor(() => _f.Network.DeviceMappings[3].ZWaveNode.name == "Dimmer", 20));
        }

        [Fact]
        public void A_diagnostic_ping_reaches_the_node()
        {
            // The ping result is read from the reply itself, with no polling.
            var res = _f.Post("device-diag.html", new { request = "start-func", home_id = _f.Network.ZWaveHomeIdAsHex, node_id = "4", device_diag = "ping" });
            Assert.Contains("Successfully pinged", res.ToString());
        }

        [Fact]
        public void An_event_action_sets_a_config_parameter()
        {
            var homeId = _f.Network.ZWaveHomeIdAsHex;
            // EventRef 1 is a plain ref; the fake host names any event ref "Event" plus the
            // number.
            var action = new EventActionSetConfiguration
            {
                HomeId = homeId,
                EventRef = 1,
                DevOrFeatRef = _f.Network.DeviceMappings[2].HsDeviceRef,
                Parameter = 1,
                Value = 1,
            };
            Assert.True(_f.Network.QueueEventAction(action));
            // Queuing returns before the node is set, so the new value is polled for.
            Assert.True(ZWaveFixture.WaitFor(() => _f.Plugin.GetConfigParameterValue(homeId, 2, 1) == 1, 20));
        }

        [Fact]
        public void A_firmware_upload_is_taken_from_the_temp_folder()
        {
            // A file named post1 exists both in temp and in the working directory, each with
            // different content.
            Directory.CreateDirectory("temp");
            File.WriteAllText("temp/post1", "fw");
            File.WriteAllText("post1", "kept");
            // The post names the working-directory post1 as the temp file. The checks show the
            // upload is taken from temp by name and ends up as temp/fw.bin, while the given path
            // stays untouched.
            _f.Plugin.PostBackProc("update-device-firmware.html", "qqfile=fw.bin&FirmwareFileUpload_Temp_File=" + Path.GetFullPath("post1"), "admin", 1);
            Assert.Equal("kept", File.ReadAllText("post1"));
            Assert.Equal("fw", File.ReadAllText("temp/fw.bin"));
        }
    }
}
