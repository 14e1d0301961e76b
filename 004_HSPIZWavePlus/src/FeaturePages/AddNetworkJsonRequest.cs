/*
 * Wraps an incoming page request and exposes its add-network form fields as string properties.
 * Each property reads one fixed JSON key through the base Get. The constructor rejects any request
 * that lacks the network-name key, so every instance carries at least that value. The typed
 * helpers then turn the raw strings into usable values: the connection type text becomes an enum,
 * the external flag becomes a bool, and the two port strings become integers.
 */
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Features;
using HSPI_ZWavePlus.ZWave;

namespace HSPI_ZWavePlus.FeaturePages
{
    /// <summary>
    /// Encapsulates the JSON data for an add-network request.
    /// </summary>
    public class AddNetworkJsonRequest : JsonRequest
    {
        /// <summary>
        /// Each key is looked up exactly as written. The security-key names match the element ids
        /// that AddNetworkPage.ImportSecurityKeys fills (for example sec-key-s2un), so renaming one
        /// side breaks the pairing.
        /// </summary>
        protected const string NetworkNameKey = "network-name";
        protected const string ExternalKey = "external";
        protected const string IpAddressKey = "ip-address";
        protected const string WsPortKey = "ws-port";
        protected const string UiPortKey = "ui-port";
        protected const string InterfaceConnectionTypeKey = "iface-con-type";
        protected const string SerialPortKey = "serial-port";
        protected const string SecKeyS2UnauthenticatedKey = "sec-key-s2un";
        protected const string SecKeyS2AuthenticatedKey = "sec-key-s2au";
        protected const string SecKeyS2AccessControlKey = "sec-key-s2ac";
        protected const string SecKeyS0Key = "sec-key-s0";
        protected const string SecKeyLRS2AuthenticatedKey = "sec-key-lr-s2au";
        protected const string SecKeyLRS2AccessControlKey = "sec-key-lr-s2ac";

        /// <summary>
        /// Each property returns whatever Get yields for its key. Only the network name is checked
        /// in the constructor, so any other field may be absent from the data.
        /// </summary>
        public string NetworkName
        {
            get => Get(NetworkNameKey);
            private set => Put(NetworkNameKey, value);
        }

        public string External
        {
            get => Get(ExternalKey);
            private set => Put(ExternalKey, value);
        }

        public string IpAddress
        {
            get => Get(IpAddressKey);
            private set => Put(IpAddressKey, value);
        }

        public string WsPort
        {
            get => Get(WsPortKey);
            private set => Put(WsPortKey, value);
        }

        public string UiPort
        {
            get => Get(UiPortKey);
            private set => Put(UiPortKey, value);
        }

        public string SerialPort
        {
            get => Get(SerialPortKey);
            private set => Put(SerialPortKey, value);
        }
        
        public string InterfaceConnectionType
        {
            get => Get(InterfaceConnectionTypeKey);
            private set => Put(InterfaceConnectionTypeKey, value);
        }

        public string SecKeyS2Unauthenticated
        {
            get => Get(SecKeyS2UnauthenticatedKey);
            private set => Put(SecKeyS2UnauthenticatedKey, value);
        }

        public string SecKeyS2Authenticated
        {
            get => Get(SecKeyS2AuthenticatedKey);
            private set => Put(SecKeyS2AuthenticatedKey, value);
        }

        public string SecKeyS2AccessControl
        {
            get => Get(SecKeyS2AccessControlKey);
            private set => Put(SecKeyS2AccessControlKey, value);
        }

        public string SecKeyS0
        {
            get => Get(SecKeyS0Key);
            private set => Put(SecKeyS0Key, value);
        }

        public string SecKeyLRS2Authenticated
        {
            get => Get(SecKeyLRS2AuthenticatedKey);
            private set => Put(SecKeyLRS2AuthenticatedKey, value);
        }

        public string SecKeyLRS2AccessControl
        {
            get => Get(SecKeyLRS2AccessControlKey);
            private set => Put(SecKeyLRS2AccessControlKey, value);
        }

        /// <summary>
        /// Throws KeyNotFoundException before the object can be used. Every caller in
        /// AddNetworkPage catches it and shows the message as a warning popup.
        /// </summary>
        public AddNetworkJsonRequest(JsonRequest request) : base(request)
        {
            if (!Contains(NetworkNameKey))
            {
                throw new KeyNotFoundException($"{NetworkNameKey} key not found in data");
            }
        }

        /// <summary>
        /// The match is exact and case-sensitive. For example, "znet" gives ZNet, while "ZNet",
        /// null or any other text falls to Unknown.
        /// </summary>
        public EInterfaceConnectionType GetInterfaceConnectionType()
        {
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

        /// <summary>
        /// Convert.ToBoolean returns false for null and accepts "true" or "false" in any letter
        /// case. Other text, such as "1" or "yes", throws FormatException.
        /// </summary>
        public bool IsExternal()
        {
            return Convert.ToBoolean(External);
        }

        /// <summary>
        /// Convert.ToInt32 returns 0 for null, so "3000" gives 3000 and null gives 0. It throws
        /// FormatException for empty or non-numeric text and OverflowException for values outside
        /// the int range.
        /// </summary>
        public int GetWsPort()
        {
            return Convert.ToInt32(WsPort);
        }

        public int GetUiPort()
        {
            return Convert.ToInt32(UiPort);
        }
    }
}
