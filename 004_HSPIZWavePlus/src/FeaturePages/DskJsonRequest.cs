/*
 * Wraps a request that carries a pin value under the key pin, exposing it as a string and throwing
 * KeyNotFoundException from the constructor when the key is absent.
 */
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;

namespace HSPI_ZWavePlus.FeaturePages
{
    public class DskJsonRequest : JsonRequest
    {
        //Keys
        protected const string PinKey = "pin";

        //Properties
        public string Pin
        {
            get => Get(PinKey);
            private set => Put(PinKey, value);
        }

        public DskJsonRequest(JsonRequest request) : base(request)
        {
            if (!request.Contains(PinKey)) { throw new KeyNotFoundException($"{PinKey} key not found in data"); }
        }
    }
}
