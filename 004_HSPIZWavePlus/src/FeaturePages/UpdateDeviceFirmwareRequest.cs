/*
 * Wraps a page JsonRequest for the firmware page and exposes home-id, node-id and
 * firmware-file-name as properties. The constructor requires home-id and node-id and throws
 * KeyNotFoundException naming the first missing one; firmware-file-name is optional.
 */
using HomeSeer.PluginSdk.Features;

namespace HSPI_ZWavePlus.FeaturePages
{
    public class UpdateDeviceFirmwareRequest : JsonRequest
    {
        protected const string HomeIdKey = "home-id";
        protected const string FirmwareFileNameKey = "firmware-file-name";
        protected const string NodeIdKey = "node-id";

        public string HomeId
        {
            get { return base.Get(HomeIdKey); }
            private set { base.Put(HomeIdKey, value); }
        }

        public string NodeId
        {
            get { return base.Get(NodeIdKey); }
            private set { base.Put(NodeIdKey, value); }
        }

        public string FirmwareFileName
        {
            get { return base.Get(FirmwareFileNameKey);  }
            private set { base.Put(FirmwareFileNameKey, value); }
        }

        public UpdateDeviceFirmwareRequest(JsonRequest request) : base(request)
        {
            if ( !Contains(HomeIdKey))
            {
                throw new System.Collections.Generic.KeyNotFoundException(HomeIdKey + " key not found in data");
            }

            if ( !Contains(NodeIdKey))
            {
                throw new System.Collections.Generic.KeyNotFoundException(NodeIdKey + " key not found in data");
            }
        }

        /// <summary>
        /// Converts node-id with Convert.ToInt32: "12" gives 12, a non-numeric value throws
        /// FormatException, and a null string gives 0.
        /// </summary>
        public int GetNodeId()
        {
            return System.Convert.ToInt32(NodeId);
        }
    }
}
