/*
 * Wraps an exclusion request and exposes network-id as NetworkId. The constructor throws
 * KeyNotFoundException naming the key when the incoming data lacks it, so handlers can read
 * NetworkId without checking.
 */
using HomeSeer.PluginSdk.Features;
using ZWaveJS.NET.Enums;
using System.Collections.Generic;

namespace HSPI_ZWavePlus.FeaturePages
{
    public class StartExcludeJsonRequest : JsonRequest
    {
        protected const string NetworkIdKey = "network-id";

        public string NetworkId
        {
            get { return base.Get(NetworkIdKey);  }
            private set { base.Put(NetworkIdKey, value); }
        }

        public StartExcludeJsonRequest(JsonRequest request) : base(request)
        {
            if ( !Contains(NetworkIdKey))
            {
                throw new System.Collections.Generic.KeyNotFoundException(NetworkIdKey + " key not found in data");
            }
        }
    }
}
