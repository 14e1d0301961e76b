/*
 * Wraps a settings-page JsonRequest as typed accessors for one network's interface settings.
 * Construction fails unless the network id is present. Each property then reads its key's raw
 * string on demand, and GetInterfaceConnectionType maps the connection-type string to the enum.
 */
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;
using HSPI_ZWavePlus.ZWave;

namespace HSPI_ZWavePlus.FeaturePages
{
    /// <summary>
    /// Typed view of a settings-page request about a network's interface: connection type, serial
    /// port and security keys. The keys are those of AddNetworkJsonRequest plus the network id.
    /// </summary>
    public class SaveInterfaceSettingsJsonRequest : JsonRequest
    {
        /// <summary>
        /// These are the page's field names. Every string property below reads one of them through
        /// Get, so renaming a field on the page means changing its key here.
        /// </summary>
        protected const string NetworkIdKey = "network-id";
        protected const string InterfaceConnectionTypeKey = "iface-con-type";
        protected const string SerialPortKey = "serial-port";
        protected const string SecKeyS2UnauthenticatedKey = "sec-key-s2un";
        protected const string SecKeyS2AuthenticatedKey = "sec-key-s2au";
        protected const string SecKeyS2AccessControlKey = "sec-key-s2ac";
        protected const string SecKeyS0Key = "sec-key-s0";
        protected const string SecKeyLRS2AuthenticatedKey = "sec-key-lr-s2au";
        protected const string SecKeyLRS2AccessControlKey = "sec-key-lr-s2ac";

        /// <summary>
        /// Each property calls Get on every read and nothing is cached or checked, so only the
        /// network id is known to be present.
        /// </summary>
        public string NetworkId => Get(NetworkIdKey);
        public string InterfaceConnectionType => Get(InterfaceConnectionTypeKey);
        public string SerialPort => Get(SerialPortKey);
        public string SecKeyS2Unauthenticated => Get(SecKeyS2UnauthenticatedKey);
        public string SecKeyS2Authenticated => Get(SecKeyS2AuthenticatedKey);
        public string SecKeyS2AccessControl => Get(SecKeyS2AccessControlKey);
        public string SecKeyS0 => Get(SecKeyS0Key);
        public string SecKeyLRS2Authenticated => Get(SecKeyLRS2AuthenticatedKey);
        public string SecKeyLRS2AccessControl => Get(SecKeyLRS2AccessControlKey);

        public SaveInterfaceSettingsJsonRequest(JsonRequest request) : base(request)
        {
            // The network id is the one key checked up front. Without it the request names no
            // network, and the caller gets a KeyNotFoundException before any property is read.
            if (!Contains(NetworkIdKey))
            {
                throw new KeyNotFoundException(NetworkIdKey + " key not found in data");
            }
        }

        /// <summary>
        /// Same select values as the add-network page: "serial", "network", "znet", "internal";
        /// anything else gives Unknown.
        /// </summary>
        public EInterfaceConnectionType GetInterfaceConnectionType()
        {
            // Matching is exact and case-sensitive. "Serial", and a null value (which matches no
            // case), both fall to Unknown.
            switch (InterfaceConnectionType)
            {
                case "serial":
                    return EInterfaceConnectionType.SerialPort;
                case "network":
                    return EInterfaceConnectionType.Network;
                case "znet":
                    return EInterfaceConnectionType.ZNet;
                case "internal":
                    return EInterfaceConnectionType.Internal;
                default:
                    return EInterfaceConnectionType.Unknown;
            }
        }
    }
}
