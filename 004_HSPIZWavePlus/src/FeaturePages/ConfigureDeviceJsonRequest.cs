/*
 * Wraps a page's JsonRequest in a typed view of a device's node id, name and two location fields,
 * each read as a string through the base Get and Put by a fixed key. The constructor rejects a
 * request that lacks any of the four keys, so a built instance is known to carry all of them.
 */
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;

namespace HSPI_ZWavePlus.FeaturePages
{
    public class ConfigureDeviceJsonRequest : JsonRequest
    {
        //Keys
        protected const string DeviceNodeIdKey = "dev-node-id";
        protected const string DeviceNameKey = "dev-name";
        protected const string DeviceLocation1Key = "dev-loc1";
        protected const string DeviceLocation2Key = "dev-loc2";

        //Properties
        public string DeviceNodeId
        {
            get => Get(DeviceNodeIdKey);
            // Values arrive through the base(request) constructor, and the private setter keeps
            // callers outside the class from changing them.
            private set => Put(DeviceNodeIdKey, value);
        }

        public string DeviceName
        {
            get => Get(DeviceNameKey);
            private set => Put(DeviceNameKey, value);
        }

        public string DeviceLocation1
        {
            get => Get(DeviceLocation1Key);
            private set => Put(DeviceLocation1Key, value);
        }

        public string DeviceLocation2
        {
            get => Get(DeviceLocation2Key);
            private set => Put(DeviceLocation2Key, value);
        }

        public ConfigureDeviceJsonRequest(JsonRequest request) : base(request)
        {
            // Checks run in key order, so when several keys are absent the message names the
            // first, e.g. a request lacking both dev-node-id and dev-name reports dev-node-id.
            if (!request.Contains(DeviceNodeIdKey)) { throw new KeyNotFoundException($"{DeviceNodeIdKey} key not found in data"); }
            if (!request.Contains(DeviceNameKey)) { throw new KeyNotFoundException($"{DeviceNameKey} key not found in data"); }
            if (!request.Contains(DeviceLocation1Key)) { throw new KeyNotFoundException($"{DeviceLocation1Key} key not found in data"); }
            if (!request.Contains(DeviceLocation2Key)) { throw new KeyNotFoundException($"{DeviceLocation2Key} key not found in data"); }
        }
    }
}
