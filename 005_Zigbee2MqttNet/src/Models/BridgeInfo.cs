/*
 * Holds the bridge info message that the client stores in its BridgeInfo property when the
 * bridge/info topic arrives. Fields missing from the JSON keep their defaults, so PermitJoin reads
 * false and PermitJoinTimeout reads 0.
 */
using System;
using Newtonsoft.Json;

namespace Zigbee2MqttNet.Models
{
    /// <summary>
    /// Information about the bridge
    /// </summary>
    public class BridgeInfo
    {
        [JsonProperty(PropertyName = "version", Required = Required.Default)]
        public string Version { get; set; }

        [JsonProperty(PropertyName = "commit", Required = Required.Default)]
        public string Commit { get; set; }

        [JsonProperty(PropertyName = "coordinator", Required = Required.Default)]
        public CoordinatorInfo Coordinator { get; set; }

        [JsonProperty(PropertyName = "network", Required = Required.Default)]
        public NetworkInfo Network { get; set; }

        [JsonProperty(PropertyName = "log_level", Required = Required.Default)]
        public string LogLevel { get; set; }

        [JsonProperty(PropertyName = "permit_join", Required = Required.Default)]
        public bool PermitJoin { get; set; }

        [JsonProperty(PropertyName = "permit_join_timeout", Required = Required.Default)]
        public int PermitJoinTimeout { get; set; }

        [JsonProperty(PropertyName = "restart_required", Required = Required.Default)]
        public bool RestartRequired { get; set; }

        /// <summary>
        /// BridgeConfig needs BridgeConfigJsonConverter to set AvailabilityEnabled; the client
        /// registers it in the settings it uses when deserializing this type.
        /// </summary>
        [JsonProperty(PropertyName = "config", Required = Required.Default)]
        public BridgeConfig Config { get; set; }
    }
}
