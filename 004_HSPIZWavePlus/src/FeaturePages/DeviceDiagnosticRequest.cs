/*
 * Typed view over a diagnostics page request carrying the diagnostic name, node id and home id as
 * strings. The constructor throws KeyNotFoundException when device-diag, node-id or home-id is
 * absent, testing them in that order. DeviceDiagPage builds one at the start of both handlers, so
 * a missing key there becomes a warning popup.
 */
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;

namespace HSPI_ZWavePlus.FeaturePages
{
    public class DeviceDiagnosticRequest : JsonRequest
    {
        //Keys
        protected const string HomeIdKey = "home-id";
        protected const string NodeIdKey = "node-id";
        protected const string DeviceDiagnosticKey = "device-diag";
        
        
        //Properties
        public string DeviceDiagnostic
        {
            get => Get(DeviceDiagnosticKey);
            private set => Put(DeviceDiagnosticKey, value);
        }
        /// <summary>
        /// NodeId stays text, and DeviceDiagPage converts it with Convert.ToInt32 or compares it to
        /// a mapping's NodeId.ToString().
        /// </summary>
        public string NodeId
        {
            get => Get(NodeIdKey);
            private set => Put(NodeIdKey, value);
        }
        public string HomeId
        {
            get => Get(HomeIdKey);
            private set => Put(HomeIdKey, value);
        }

        public DeviceDiagnosticRequest(JsonRequest request) : base(request)
        {
            if (!request.Contains(DeviceDiagnosticKey)) { throw new KeyNotFoundException($"{DeviceDiagnosticKey} key not found in data"); }
            if (!request.Contains(NodeIdKey)) { throw new KeyNotFoundException($"{NodeIdKey} key not found in data"); }
            if (!request.Contains(HomeIdKey)) { throw new KeyNotFoundException($"{HomeIdKey} key not found in data"); }
        }
    }
}
