/*
 * Wraps an inclusion request and checks in the constructor that network-id and strategy exist,
 * throwing KeyNotFoundException otherwise. It converts the numeric strings for strategy and
 * protocol into the ZWaveJS.NET enums.
 */
using System;
using System.Collections.Generic;
using ZWaveJS.NET.Enums;
using HomeSeer.PluginSdk.Features;

namespace HSPI_ZWavePlus.FeaturePages
{
    public class StartIncludeJsonRequest : JsonRequest
    {
        protected const string NetworkIdKey = "network-id";
        protected const string StrategyKey = "strategy";
        protected const string DskKey = "dsk";
        protected const string ProtocolKey = "protocol";

        public string NetworkId
        {
            get { return base.Get(NetworkIdKey);  }
            private set { base.Put(NetworkIdKey, value); }
        }

        public string Strategy
        {
            get { return base.Get(StrategyKey);  }
            private set { base.Put(StrategyKey, value); }
        }

        public string Dsk
        {
            get { return base.Get(DskKey);  }
            private set { base.Put(DskKey, value); }
        }

        public string Protocol
        {
            get { return base.Get(ProtocolKey);  }
            private set { base.Put(ProtocolKey, value); }
        }

        public StartIncludeJsonRequest(JsonRequest request) : base(request)
        {
            if ( !Contains(NetworkIdKey))
            {
                throw new System.Collections.Generic.KeyNotFoundException(NetworkIdKey + " key not found in data");
            }

            if ( !Contains(StrategyKey) )
            {
                throw new System.Collections.Generic.KeyNotFoundException(StrategyKey + " key not found in data");
            }
        }

        /// <summary>
        /// Strategy is sent as an integer string, so "2" casts to (InclusionStrategy)2; a
        /// non-numeric value throws FormatException.
        /// </summary>
        public InclusionStrategy GetInclusionStrategy()
        {
            return (InclusionStrategy) Convert.ToInt32(Strategy);
        }

        /// <summary>
        /// Protocol is not checked in the constructor. If it is absent and the getter returns null,
        /// Convert.ToInt32 yields 0 and the cast gives (Protocols)0.
        /// </summary>
        public Protocols GetProtocol()
        {
            return (Protocols) Convert.ToInt32(Protocol);
        }
    }
}
