/*
 * Wraps a page request describing an association change and parses its string fields into
 * ZWaveJS.NET types. A device reference is a node id, optionally followed by an underscore and an
 * endpoint, and a destination list separates such references with commas. The constructor checks
 * only home-id and src-device. Group, add and dest-devices are read only when their parsing
 * methods are called.
 */
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;
using ZWaveJS.NET;

namespace HSPI_ZWavePlus.FeaturePages
{
    public class ManageAssociationsJsonRequest : JsonRequest
    {
        //Keys
        protected const string HomeIdKey = "home-id";
        protected const string SourceDeviceKey = "src-device";
        protected const string GroupKey = "group";
        protected const string AddKey = "add";
        protected const string DestinationDevicesKey = "dest-devices";

        //Properties
        public string HomeId
        {
            get => Get(HomeIdKey);
            private set => Put(HomeIdKey, value);
        }
        public string SourceDevice
        {
            get => Get(SourceDeviceKey);
            private set => Put(SourceDeviceKey, value);
        }
        public string Group
        {
            get => Get(GroupKey);
            private set => Put(GroupKey, value);
        }
        public string Add
        {
            get => Get(AddKey);
            private set => Put(AddKey, value);
        }
        public string DestinationDevices
        {
            get => Get(DestinationDevicesKey);
            private set => Put(DestinationDevicesKey, value);
        }

        public ManageAssociationsJsonRequest(JsonRequest request) : base(request)
        {
            if (!request.Contains(HomeIdKey)) { throw new KeyNotFoundException($"{HomeIdKey} key not found in data"); }
            if (!request.Contains(SourceDeviceKey)) { throw new KeyNotFoundException($"{SourceDeviceKey} key not found in data"); }
        }


        /// <summary>
        /// Returns null for a null or empty source. Otherwise '7_2' gives node 7 with endpoint 2,
        /// and '7' gives node 7 with a null endpoint. Parts after a second underscore are ignored,
        /// and a non-numeric part throws from Convert.ToInt32.
        /// </summary>
        public AssociationAddress GetSourceDevice()
        {
            if (!String.IsNullOrEmpty(SourceDevice))
            {
                var parts = SourceDevice.Split('_');
                var nodeId = System.Convert.ToInt32(parts[0]);

                int? endpoint = null;
                if (parts.Length > 1) { endpoint = System.Convert.ToInt32(parts[1]); }

                return new AssociationAddress() { nodeId = nodeId, endpoint = endpoint };
            }
            return null;
        }

        /// <summary>
        /// Convert.ToByte limits the group to 0 to 255 and throws OverflowException outside that
        /// range, though the result is returned widened to an int.
        /// </summary>
        public int GetGroup()
        {
            return System.Convert.ToByte(Get(GroupKey));
        }

        public bool IsAdd()
        {
            return System.Convert.ToBoolean(Get(AddKey));
        }

        /// <summary>
        /// For example, '3,5_1' yields two addresses: node 3 with no endpoint, and node 5 with
        /// endpoint 1. An empty string splits into one empty part, which Convert.ToInt32 rejects
        /// with a FormatException.
        /// </summary>
        public List<AssociationAddress> GetDestinationDevices()
        {
            var associationAddresses = new List<AssociationAddress>();

            foreach (var device in Get(DestinationDevicesKey).Split(','))
            {
                var parts = device.Split('_');
                var nodeId = System.Convert.ToInt32(parts[0]);

                int? endpoint = null;
                if (parts.Length > 1) { endpoint = System.Convert.ToInt32(parts[1]); }

                associationAddresses.Add(new AssociationAddress() { nodeId = nodeId, endpoint = endpoint });
            }

            return associationAddresses;
        }
    }
}
