/*
 * Wraps the page's configure-device request data and insists up front that all four keys are
 * present, so ConfigureDevice can read the properties without further checks.
 */
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;

namespace HSPI_ZigbeePlus.FeaturePages
{
    public class ConfigureDeviceJsonRequest : JsonRequest
    {
        protected const string DeviceIeeeAddressKey = "dev-ieee-address";
        protected const string DeviceNameKey = "dev-name";
        protected const string DeviceLocation1Key = "dev-loc1";
        protected const string DeviceLocation2Key = "dev-loc2";

        /// <summary>
        /// Each property reads its value by key from the underlying request data; the setters are
        /// private.
        /// </summary>
        public string DeviceIeeeAddress
        {
            get => Get(DeviceIeeeAddressKey);
            private set => Put(DeviceIeeeAddressKey, value);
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

        /// <summary>
        /// Keys are checked in the order address, name, location 1, location 2, and the first
        /// missing one throws KeyNotFoundException naming that key. Only presence is checked, so an
        /// empty value passes.
        /// </summary>
        public ConfigureDeviceJsonRequest(JsonRequest request) : base(request)
        {
            if (!Contains(DeviceIeeeAddressKey))
                throw new KeyNotFoundException($"{DeviceIeeeAddressKey} key not found in data");
            if (!Contains(DeviceNameKey))
                throw new KeyNotFoundException($"{DeviceNameKey} key not found in data");
            if (!Contains(DeviceLocation1Key))
                throw new KeyNotFoundException($"{DeviceLocation1Key} key not found in data");
            if (!Contains(DeviceLocation2Key))
                throw new KeyNotFoundException($"{DeviceLocation2Key} key not found in data");
        }
    }
}
