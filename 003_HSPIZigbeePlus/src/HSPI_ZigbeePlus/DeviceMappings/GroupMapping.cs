/*
 * Keeps one Zigbee2MQTT group in step with a HomeSeer device. The constructor looks for an
 * existing ZigbeePlus device by its "group_id" extra data. CreateUpdateHsDevice creates a device
 * when that search failed or the device has since gone, then hands feature work to a FeatureScenes
 * instance built around the same group. GetCommand turns control events into one command
 * dictionary. _hsDeviceRef is the shared state: it stays zero until a device is found or created.
 */
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using System;
using System.Collections.Generic;
using static Zigbee2MqttNet.Models.Devices.Device;
using Zigbee2MqttNet.Models;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using HSPI_ZigbeePlus.Util;
using static HomeSeer.PluginSdk.Devices.StatusGraphic;
using System.Reflection;

namespace HSPI_ZigbeePlus.DeviceMappings
{
    class GroupMapping
    {
        /// <summary>
        /// Set once, when the class is first used, and shared by every mapping, so all instances
        /// talk to the same HomeSeer controller.
        /// </summary>
        private static Controller _controller = Controller.GetInstance();
        private static IHsController _hs = _controller.HS;

        private Group _zigbeeGroup;
        private int _hsDeviceRef;
        private string _hsDeviceName;
        private FeatureScenes _featureScenes;

        public int HsDeviceRef { get { return _hsDeviceRef; } }
        public string FriendlyName { get { return _zigbeeGroup.FriendlyName; } }
        public string GroupId { get { return _zigbeeGroup.Id; } }
        public Group ZigbeeGroup { get { return _zigbeeGroup; } }

        public GroupMapping(Group zigbeeGroup)
        {
            _zigbeeGroup = zigbeeGroup;

            // Search hs device
            List<int> refList = _hs.GetRefsByInterface("ZigbeePlus", true);
            // For int, List.Find returns 0 when no ref matches, so a zero ref means no device
            // carries this group's id yet.
            _hsDeviceRef = refList.Find((r) => Utils.GetExtraData(r, "group_id") == GroupId);
            HsDevice device = null;
            if (_hsDeviceRef > 0)
            {
                device = _hs.GetDeviceWithFeaturesByRef(_hsDeviceRef);
                _hsDeviceName = device.Name;
            }

            // device stays null when no HomeSeer device was found, so FeatureScenes is built
            // without one and only gets the device later through CreateUpdateHsFeatures.
            _featureScenes = new FeatureScenes(device, zigbeeGroup);

        }
        public void UpdateZigbeeGroup(Group group)
        {
            if (group != null)
            {
                _zigbeeGroup = group;

                _featureScenes?.UpdateScenes(group);
            }
        }
        public void CreateUpdateHsDevice(bool forceUpdate, string name = null, string location = null, string location2 = null)
        {
            // A new device is created both when none was found and when the stored ref no longer
            // exists in HomeSeer, for example after a user deleted it.
            if (_hsDeviceRef == 0 || _hs.DoesRefExist(_hsDeviceRef) == false)
            {
                // Add extradata
                PlugExtraData extraData = new PlugExtraData();
                // The constructor matches on this tag, so devices created here are found again by
                // later mappings of the same group.
                extraData.AddNamed("group_id", GroupId);
                extraData.AddNamed("version", Assembly.GetEntryAssembly().GetName().Version.ToString());

                NewDeviceData newDevice = DeviceFactory.CreateDevice("ZigbeePlus")
                    .WithName(FriendlyName)
                    .WithLocation(string.IsNullOrEmpty(location) ? "ZigbeePlus" : location)
                    .WithLocation2(string.IsNullOrEmpty(location2) ? "Plugin" : location2)
                    .WithExtraData(extraData)
                    .PrepareForHs();

                _hsDeviceRef = _hs.CreateDevice(newDevice);
                _hsDeviceName = FriendlyName;

                Logger.LogInfo($"Created HS Device {_hsDeviceRef} for {_hsDeviceName}");
            }

            // This runs after a fresh create and for an existing device alike, so features are
            // checked on every call.
            CreateUpdateHsFeatures(forceUpdate);
        }
        void CreateUpdateHsFeatures(bool forceUpdate)
        {
            // The device is loaded with its features so FeatureScenes can see what already exists;
            // a null result is logged and nothing changes.
            HsDevice device = _hs.GetDeviceWithFeaturesByRef(_hsDeviceRef);
            if (device == null)
            {
                Logger.LogError($"{FriendlyName}: Cannot load device #{_hsDeviceRef}");
                return;
            }

            _featureScenes?.CreateUpdateHsFeatures(device, forceUpdate);
        }
        public void UpdateFeatureValues(Dictionary<string, object> values)
        {
            if (values != null)
            {
                foreach (var val in values)
                {
                }
            }
        }
        public void UpdateScenesFeature(int sceneId)
        {
            if(_featureScenes != null)
            {
                _featureScenes.UpdateStatus(sceneId);
            }
        }

        /// <summary>
        /// Events are grouped by the target feature's "property" extra data. The "##scenes##" group
        /// goes to FeatureScenes, and any other property is only traced. For example, two scene
        /// events and one "state" event give two groups, and only the scene commands reach the
        /// result; later keys overwrite equal earlier ones.
        /// </summary>
        public Dictionary<string, object> GetCommand(List<ControlEvent> controlEvents)
        {
            Dictionary<string, object> data = new Dictionary<string, object>();

            Dictionary<string, List<ControlEvent>> controlEventsGroup = new Dictionary<string, List<ControlEvent>>();

            foreach (var controlEvent in controlEvents)
            {
                string property = Utils.GetExtraData(controlEvent.TargetRef, "property");
                if (controlEventsGroup.ContainsKey(property) == false)
                    controlEventsGroup[property] = new List<ControlEvent>();
                controlEventsGroup[property].Add(controlEvent);
            }

            foreach (var item in controlEventsGroup)
            {
                // Each group has its own try, so an exception in one is logged and the other
                // groups are still processed.
                try
                {
                    Dictionary<string, object> commands = null;

                    if (item.Key == "##scenes##" && _featureScenes != null)
                    {
                        commands = _featureScenes.GetCommands(item.Value);

                    }
                    else
                    {
                        Logger.LogTrace($"{FriendlyName}: Cannot find feature mapping for property={item.Key}.");
                    }

                    if (commands != null)
                    {
                        foreach (var entry in commands)
                        {
                            data[entry.Key] = entry.Value;
                        }
                    }

                }
                catch (Exception ex)
                {
                    Logger.LogError(ex.Message);
                    Logger.LogTrace(ex.ToString());
                }
            }
            return data;
        }

        public void DeleteHsDevices()
        {
            try
            {
                // A ref of 0 means no device was found or created, so there is nothing to delete;
                // failures are logged, not rethrown.
                if (_hsDeviceRef > 0)
                {
                    Logger.LogInfo($"{FriendlyName}: Deleting HS device and features");
                    _hs.DeleteDevice(_hsDeviceRef);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }
    }
}
