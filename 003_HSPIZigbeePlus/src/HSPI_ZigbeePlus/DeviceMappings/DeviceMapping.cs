/*
 * Links one Zigbee2MQTT device to one HomeSeer device and the features beneath it. The constructor
 * finds an existing HomeSeer device by its stored "ieee_address" extra data and builds one mapping
 * per exposed property, plus the scenes, availability and last-seen helpers. CreateUpdateHsDevice
 * then creates the HomeSeer device if needed and has every mapping create or refresh its feature.
 * Incoming MQTT state flows through UpdateFeatureValues to the matching mapping. HomeSeer control
 * events flow back through GetCommand, which groups them by each feature's "property" extra data
 * and merges the mappings' answers into one payload.
 */
using System;
using System.Reflection;
using System.Collections.Generic;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using Zigbee2MqttNet.Models.Devices;
using Zigbee2MqttNet.Models.Devices.Exposes;
using HSPI_ZigbeePlus.Util;

namespace HSPI_ZigbeePlus.DeviceMappings
{
    internal class DeviceMapping
    {
        public string Name => GetHsDeviceFullName();

        public int HsDeviceRef => _hsDeviceRef;

        public string FriendlyName => _zigbeeDevice.FriendlyName;

        public string IeeeAddress => _zigbeeDevice.IeeeAddress;

        public Device ZigbeeDevice => _zigbeeDevice;

        private Device _zigbeeDevice;
        private int _hsDeviceRef;
        private string _hsDeviceName;
        private FeatureScenes _featureScenes;
        private FeatureAvailability _featureAvailability;
        private FeatureLastSeen _featureLastSeen;
        private EDeviceType _deviceType;
        /// <summary>
        /// Keyed by Zigbee2MQTT property name. A value may be null when FeatureMappingBase.Create
        /// has no mapping for that expose type, so every reader checks for null before use.
        /// </summary>
        Dictionary<string, FeatureMappingBase> _features = new Dictionary<string, FeatureMappingBase>();

        private static Controller _controller = Controller.GetInstance();
        private static IHsController _hs = _controller.HS;

        public DeviceMapping(Device zigbeeDevice)
        {
            _zigbeeDevice = zigbeeDevice;

            // Scans every HomeSeer device owned by the plugin and picks the one whose
            // "ieee_address" extra data matches this device. A result that is not greater than
            // zero is treated as no existing device.
            var hsRefs = _hs.GetRefsByInterface("ZigbeePlus", true);
            _hsDeviceRef = hsRefs.Find(r => Utils.GetExtraData(r, "ieee_address") == IeeeAddress);
            HsDevice hsDevice = null;
            if (_hsDeviceRef > 0)
            {
                hsDevice = _hs.GetDeviceWithFeaturesByRef(_hsDeviceRef);
                // Stored as "Location2 Location Name", the same layout CreateUpdateHsDevice builds
                // for a new device, so Name reads the same either way.
                _hsDeviceName = hsDevice.Location2 + " " + hsDevice.Location + " " + hsDevice.Name;
            }

            foreach (var e in _zigbeeDevice.Definition.Exposes)
            {
                if (e is ExposeGeneric eg)
                {
                    // hsDevice is still null when no HomeSeer device exists yet, so the mappings
                    // start without a feature ref and create one later in CreateUpdateHsFeatures.
                    _features[eg.Property] = FeatureMappingBase.Create(hsDevice, IeeeAddress, eg);
                }
                else if (e is ExposeSpecific es)
                {
                    foreach (var exposeFeature in es.Features)
                    {
                        // Sub-features of a specific expose (light, switch, and so on) are keyed
                        // by their own property, so a later expose with the same property name
                        // replaces the earlier entry.
                        _features[exposeFeature.Property] = FeatureMappingBase.Create(hsDevice, IeeeAddress, exposeFeature, es);
                    }

                    // When several specific exposes appear, the last one with a listed type sets
                    // the device type. With none, _deviceType keeps its enum default.
                    switch (e.Type)
                    {
                        case EExposeType.LIGHT:
                            _deviceType = EDeviceType.Light;
                            break;
                        case EExposeType.SWITCH:
                            _deviceType = EDeviceType.Switch;
                            break;
                        case EExposeType.LOCK:
                            _deviceType = EDeviceType.Lock;
                            break;
                        case EExposeType.FAN:
                            _deviceType = EDeviceType.Fan;
                            break;
                        case EExposeType.CLIMATE:
                            _deviceType = EDeviceType.Thermostat;
                            break;
                        default:
                            break;
                    }
                }
            }
            _featureScenes = new FeatureScenes(hsDevice, _zigbeeDevice);
            _featureAvailability = new FeatureAvailability(hsDevice, _zigbeeDevice);
            _featureLastSeen = new FeatureLastSeen(hsDevice, _zigbeeDevice);
        }

        /// <summary>
        /// Replaces the cached device and refreshes the scene list only. The feature mappings built
        /// in the constructor stay as they were, while GetPropertiesToPoll reads the new
        /// definition. A null device is ignored.
        /// </summary>
        public void UpdateZigbeeDevice(Device device)
        {
            if (device != null)
            {
                _zigbeeDevice = device;
                _featureScenes?.UpdateScenes(device);
            }
        }

        /// <summary>
        /// Picks a display name in order of preference: a friendly name that differs from the IEEE
        /// address, then "Vendor Model" from the definition, then "Manufacturer ModelId", and
        /// finally the IEEE address itself.
        /// </summary>
        private string GetNameFromZ2M()
        {
            if (_zigbeeDevice.FriendlyName != _zigbeeDevice.IeeeAddress)
            {
                return _zigbeeDevice.FriendlyName;
            }

            if (!string.IsNullOrEmpty(_zigbeeDevice.Definition.Vendor) && !string.IsNullOrEmpty(_zigbeeDevice.Definition.Model))
            {
                return _zigbeeDevice.Definition.Vendor + " " + _zigbeeDevice.Definition.Model;
            }
            else if (!string.IsNullOrEmpty(_zigbeeDevice.Manufacturer) && !string.IsNullOrEmpty(_zigbeeDevice.ModelId))
            {
                return _zigbeeDevice.Manufacturer + " " + _zigbeeDevice.ModelId;
            }

            return _zigbeeDevice.IeeeAddress;
        }

        private string GetHsDeviceFullName()
        {
            if (!string.IsNullOrEmpty(_hsDeviceName))
            {
                return _hsDeviceName;
            }
            else
            {
                return GetNameFromZ2M();
            }
        }
        public void SetHsDeviceFullName(string name)
        {
            if (!string.IsNullOrEmpty(name))
            {
                _hsDeviceName = name;
            }
        }
        /// <summary>
        /// Creates the HomeSeer device only when no ref is known or the known ref no longer exists,
        /// then always goes on to create or refresh the features. An empty name, location or
        /// location2 falls back to the Zigbee2MQTT name, "ZigbeePlus" and "Plugin".
        /// </summary>
        public void CreateUpdateHsDevice(bool forceUpdate, string name = null, string location = null, string location2 = null)
        {
            if (_hsDeviceRef == 0 || !_hs.DoesRefExist(_hsDeviceRef))
            {
                PlugExtraData extraData = new PlugExtraData();
                extraData.AddNamed("ieee_address", IeeeAddress);
                // The entry assembly version stamped here is the same value that the feature
                // classes compare against to decide whether to rebuild their status graphics.
                extraData.AddNamed("version", Assembly.GetEntryAssembly().GetName().Version.ToString());

                string displayName = string.IsNullOrEmpty(name) ? GetNameFromZ2M() : name;
                string loc = string.IsNullOrEmpty(location) ? "ZigbeePlus" : location;
                string loc2 = string.IsNullOrEmpty(location2) ? "Plugin" : location2;

                //remove loc2 & loc from friendly name
                if (displayName.StartsWith(loc2 + " " + loc + " "))
                {
                    displayName = displayName.Substring(loc2.Length + loc.Length + 2);
                }

                var hsDevice = DeviceFactory.CreateDevice("ZigbeePlus")
                            .WithName(displayName)
                            .WithLocation(loc)
                            .WithLocation2(loc2)
                            .AsType(_deviceType, 0)
                            .WithExtraData(extraData)
                            .PrepareForHs();

                _hsDeviceRef = _hs.CreateDevice(hsDevice);
                _hsDeviceName = loc2 + " " + loc + " " + displayName;
                Logger.LogInfo("Created HS Device {0} for {1}", _hsDeviceRef, _hsDeviceName);
            }

            CreateUpdateHsFeatures(forceUpdate);
        }

        /// <summary>
        /// The device is reloaded with its features on every call so each mapping can find or
        /// create its own feature under the current ref. If the load fails, nothing is created.
        /// </summary>
        private void CreateUpdateHsFeatures(bool forceUpdate)
        {
            HsDevice hsDevice = _hs.GetDeviceWithFeaturesByRef(_hsDeviceRef);
            if (hsDevice == null)
            {
                Logger.LogError($"{Name}: Cannot load device #{_hsDeviceRef}");
                return;
            }
            foreach (var f in _features.Values)
            {
                f?.CreateUpdateHsFeatures(hsDevice, forceUpdate);
            }
            _featureScenes?.CreateUpdateHsFeatures(hsDevice, forceUpdate);
            _featureAvailability?.CreateUpdateHsFeatures(hsDevice, forceUpdate);
            _featureLastSeen?.CreateUpdateHsFeatures(hsDevice, forceUpdate);
        }
        /// <summary>
        /// The "last_seen" key goes to the last-seen feature, not to _features. Null values and
        /// properties with no mapping are logged at debug level and skipped, so one bad entry does
        /// not stop the rest.
        /// </summary>
        public void UpdateFeatureValues(Dictionary<string, object> values)
        {
            if (values != null)
            {
                foreach (var v in values)
                {
                    if (v.Value == null)
                    {
                        Logger.LogDebug(Name + ": ignoring null value for property " + v.Key);
                    }
                    else if (v.Key == "last_seen" && _featureLastSeen != null)
                    {
                        _featureLastSeen.UpdateStatus(Convert.ToString(v.Value));
                    }
                    else if (_features.ContainsKey(v.Key) && _features[v.Key] != null)
                    {
                        _features[v.Key].UpdateFeatureValues(v.Value);
                    }
                    else
                    {
                        Logger.LogDebug(Name + ": cannot find published property " + v.Key);
                    }
                }
            }
        }

        public void UpdateScenesFeature(int sceneId)
        {
            if (_featureScenes != null)
            {
                _featureScenes.UpdateStatus(sceneId);
            }
        }

        public void UpdateAvailability(string availability)
        {
            if (_featureAvailability != null)
            {
                _featureAvailability.UpdateStatus(availability);
            }
        }

        /// <summary>
        /// Builds one Zigbee2MQTT set payload from a batch of HomeSeer control events. Events are
        /// grouped by the "property" extra data of their target feature, so sub-features of a
        /// composite stay together. "##scenes##" goes to the scene helper. Every other group goes
        /// to the matching feature mapping.
        /// </summary>
        public Dictionary<string, object> GetCommand(List<ControlEvent> controlEvents)
        {
            Dictionary<string, object> props = new Dictionary<string, object>();
            Dictionary<string, List<ControlEvent>> controlEventsByProp = new Dictionary<string, List<ControlEvent>>();
            foreach (var cc in controlEvents)
            {
                string subProperty = Utils.GetExtraData(cc.TargetRef, "property");
                if (!controlEventsByProp.ContainsKey(subProperty))
                {
                    controlEventsByProp[subProperty] = new List<ControlEvent>();
                }
                controlEventsByProp[subProperty].Add(cc);
            }
            foreach (var kv in controlEventsByProp)
            {
                // An exception from one mapping is logged and only that property is dropped. The
                // other properties still reach the payload.
                try
                {
                    Dictionary<string, object> commands = null;
                    if (kv.Key == "##scenes##" && _featureScenes != null)
                    {
                        commands = _featureScenes.GetCommands(kv.Value);
                    }
                    else if (_features.ContainsKey(kv.Key) && _features[kv.Key] != null)
                    {
                        commands = _features[kv.Key].GetCommands(kv.Value);
                    }
                    else
                    {
                        Logger.LogTrace(Name + ": Cannot find feature mapping for property=" + kv.Key + ".");
                    }
                    if (commands != null)
                    {
                        foreach (KeyValuePair<string, object> kvProp in commands)
                        {
                            // Keys returned by different mappings are merged, and a later group
                            // overwrites an earlier group's value for the same key.
                            props[kvProp.Key] = kvProp.Value;
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex.Message);
                    Logger.LogTrace(ex.ToString());
                }
            }

            //if setting color (hue/ hue and saturation), and state is not setting to on, add on to set color
            if (props.ContainsKey("color") && !props.ContainsKey("state"))
            {
                // Example: a hue change alone yields {"color": ...}, so "state" = "ON" is added.
                // If "state" was already set, it is left as it is.
                props["state"] = "ON";
            }
            return props;
        }

        /// <summary>
        /// Returns the readable property names of the current definition. Values are empty strings,
        /// and only the keys carry meaning. If the definition throws part way through, the names
        /// gathered so far are still returned.
        /// </summary>
        public Dictionary<string, string> GetPropertiesToPoll()
        {
            Dictionary<string, string> proptoPoll = new Dictionary<string, string>();
            try
            {
                foreach (var e in _zigbeeDevice.Definition.Exposes)
                {
                    if (e is ExposeGeneric eg)
                    {
                        if (eg.IsReadable())
                        {
                            proptoPoll[eg.Property] = "";
                        }
                    }
                    else if (e is ExposeSpecific es)
                    {
                        foreach (var exposeFeature in es.Features)
                        {
                            if (exposeFeature.IsReadable())
                            {
                                proptoPoll[exposeFeature.Property] = "";
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogTrace(ex.ToString());
            }
            return proptoPoll;
        }

        /// <summary>
        /// Deleting the device by its ref is expected to take its features with it. Errors are
        /// logged, not thrown.
        /// </summary>
        public void DeleteHsDevices()
        {
            try
            {
                if (_hsDeviceRef > 0)
                {
                    Logger.LogInfo(Name + ": Deleting HS device and features");
                    _hs.DeleteDevice(_hsDeviceRef);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex.Message);
                Logger.LogDebug(ex.ToString());
            }
        }

        public FeatureMappingBase GetFeatureMapping(string property)
        {
            if (!_features.ContainsKey(property))
                return null;
            return _features[property];
        }
    }
}
