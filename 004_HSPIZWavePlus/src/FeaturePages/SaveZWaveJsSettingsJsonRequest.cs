using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;

namespace HSPI_ZWavePlus.FeaturePages
{
    /// <summary>
    /// Typed view of a settings-page request about a network's Z-Wave JS server: name, external or
    /// local, address, ports and front-end flag. Only the network id is required; the enable,
    /// disable, restart and delete requests send no more.
    /// </summary>
    public class SaveZWaveJsSettingsJsonRequest : JsonRequest
    {
        protected const string NetworkIdKey = "network-id";
        protected const string FriendlyNameKey = "network-name";
        protected const string ExternalKey = "external";
        protected const string IpAddressKey = "ip-address";
        protected const string WsPortKey = "ws-port";
        protected const string UiPortKey = "ui-port";
        protected const string ShowFrontEndKey = "show-front-end";

        public string NetworkId => Get(NetworkIdKey);
        public string FriendlyName => Get(FriendlyNameKey);
        public string IpAddress => Get(IpAddressKey);

        public SaveZWaveJsSettingsJsonRequest(JsonRequest request) : base(request)
        {
            if (!Contains(NetworkIdKey))
            {
                throw new KeyNotFoundException(NetworkIdKey + " key not found in data");
            }
        }

        public bool IsExternal() => Convert.ToBoolean(Get(ExternalKey));

        public int GetWsPort() => Convert.ToInt32(Get(WsPortKey));

        public int GetUiPort() => Convert.ToInt32(Get(UiPortKey));

        public bool ShowFrontEnd() => Convert.ToBoolean(Get(ShowFrontEndKey));
    }
}
