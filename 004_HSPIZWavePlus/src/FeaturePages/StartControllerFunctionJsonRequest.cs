/*
 * Wraps a request to run a controller function on one network and exposes network-id and
 * controller-func as string properties. The constructor copies the incoming request, then checks
 * network-id before controller-func. It throws KeyNotFoundException for the first missing key, so
 * a request lacking both reports only network-id.
 */
using HomeSeer.PluginSdk.Features;
using System.Collections.Generic;

namespace HSPI_ZWavePlus.FeaturePages
{
    public class StartControllerFunctionJsonRequest : JsonRequest
    {
        protected const string NetworkIdKey = "network-id";
        protected const string ControllerFunctionKey = "controller-func";

        public string NetworkId
        {
            get { return base.Get(NetworkIdKey);  }
            private set { base.Put(NetworkIdKey, value); }
        }

        public string ControllerFunction
        {
            get { return base.Get(ControllerFunctionKey);  }
            private set { base.Put(ControllerFunctionKey, value); }
        }

        public StartControllerFunctionJsonRequest(JsonRequest request) : base(request)
        {
            if ( !Contains(NetworkIdKey) )
            {
                throw new System.Collections.Generic.KeyNotFoundException(NetworkIdKey + " key not found in data");
            }

            if ( !Contains(ControllerFunctionKey) )
            {
                throw new System.Collections.Generic.KeyNotFoundException(ControllerFunctionKey + " key not found in data");
            }
        }
    }
}
