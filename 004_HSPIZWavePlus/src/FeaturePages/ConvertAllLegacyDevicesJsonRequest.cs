/*
 * Wraps a page's JsonRequest to expose a home id and a confirmation value as strings, keyed by
 * home-id and confirmed, and throws KeyNotFoundException from the constructor if either key is
 * absent, checking home-id first.
 */
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;

namespace HSPI_ZWavePlus.FeaturePages
{
    public class ConvertAllLegacyDevicesJsonRequest : JsonRequest
    {
        //Keys
        protected const string HomeIdKey = "home-id";
        protected const string ConfirmedKey = "confirmed";

        //Properties
        public string HomeId
        {
            get => Get(HomeIdKey);
            private set => Put(HomeIdKey, value);
        }
        /// <summary>
        /// Confirmed stays a string, and nothing here converts it to a bool, so callers must parse
        /// it themselves.
        /// </summary>
        public string Confirmed
        {
            get => Get(ConfirmedKey);
            private set => Put(ConfirmedKey, value);
        }

        public ConvertAllLegacyDevicesJsonRequest(JsonRequest request) : base(request)
        {
            if (!request.Contains(HomeIdKey)) { throw new KeyNotFoundException($"{HomeIdKey} key not found in data"); }
            if (!request.Contains(ConfirmedKey)) { throw new KeyNotFoundException($"{ConfirmedKey} key not found in data"); }
        }
    }
}
