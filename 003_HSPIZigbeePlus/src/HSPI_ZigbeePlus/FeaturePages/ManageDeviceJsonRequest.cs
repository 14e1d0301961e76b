/*
 * Wraps request data for managing one device. Only the IEEE address key is required by the
 * constructor. The force-remove and block-joining options are read as text and turned into
 * booleans on demand.
 */
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;

namespace HSPI_ZigbeePlus.FeaturePages
{
    public class ManageDeviceJsonRequest : JsonRequest
    {
        protected const string DeviceIeeeAddressKey = "dev-ieee-address";
        protected const string ForceRemoveKey = "force-remove";
        protected const string BlockJoiningKey = "block-joining";

        public string DeviceIeeeAddress
        {
            get => Get(DeviceIeeeAddressKey);
            private set => Put(DeviceIeeeAddressKey, value);
        }

        public string ForceRemove
        {
            get => Get(ForceRemoveKey);
            private set => Put(ForceRemoveKey, value);
        }

        public string BlockJoining
        {
            get => Get(BlockJoiningKey);
            private set => Put(BlockJoiningKey, value);
        }

        public ManageDeviceJsonRequest(JsonRequest request) : base(request)
        {
            if (!Contains(DeviceIeeeAddressKey))
                throw new KeyNotFoundException($"{DeviceIeeeAddressKey} key not found in data");
        }

        /// <summary>
        /// Convert.ToBoolean accepts "true" or "false" in any letter case and gives false for null.
        /// Any other text throws FormatException.
        /// </summary>
        public bool IsForceRemove()
        {
            return Convert.ToBoolean(ForceRemove);
        }

        public bool IsBlockJoining()
        {
            return Convert.ToBoolean(BlockJoining);
        }
    }
}
