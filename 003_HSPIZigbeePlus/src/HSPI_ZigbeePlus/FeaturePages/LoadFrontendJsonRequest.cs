/*
 * Wraps request data that must carry a hostname. The constructor throws KeyNotFoundException when
 * the hostname key is absent, so Hostname can be read after construction.
 */
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;

namespace HSPI_ZigbeePlus.FeaturePages
{
    public class LoadFrontendJsonRequest : JsonRequest
    {
        protected const string HostnameKey = "hostname";

        public string Hostname
        {
            get => Get(HostnameKey);
            private set => Put(HostnameKey, value);
        }

        public LoadFrontendJsonRequest(JsonRequest request) : base(request)
        {
            if (!Contains(HostnameKey))
                throw new KeyNotFoundException($"{HostnameKey} key not found in data");
        }
    }
}
