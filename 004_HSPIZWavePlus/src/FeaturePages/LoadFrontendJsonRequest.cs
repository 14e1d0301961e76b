/*
 * Wraps a page request carrying a hostname, exposing it as a string under the key hostname and
 * throwing KeyNotFoundException from the constructor if that key is missing.
 */
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;

namespace HSPI_ZWavePlus.FeaturePages
{
    public class LoadFrontendJsonRequest : JsonRequest
    {
        //Keys
        protected const string HostnameKey = "hostname";

        //Properties
        public string Hostname
        {
            get => Get(HostnameKey);
            private set => Put(HostnameKey, value);
        }

        public LoadFrontendJsonRequest(JsonRequest request) : base(request)
        {
            if (!request.Contains(HostnameKey)) { throw new KeyNotFoundException($"{HostnameKey} key not found in data"); }
        }
    }
}
