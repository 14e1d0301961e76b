/*
 * Describes the coordinator inside bridge info: its IEEE address, a type string, and a meta map
 * whose values stay untyped objects as Json.NET produces them.
 */
using Newtonsoft.Json;
using Zigbee2MqttNet.Models;
using System.Collections.Generic;

namespace Zigbee2MqttNet.Models
{
    public class CoordinatorInfo
    {
        [JsonProperty(PropertyName = "ieee_address", Required = Required.Default)]
        public string IeeeAddress { get; set; }

        [JsonProperty(PropertyName = "type", Required = Required.Default)]
        public string Type { get; set; }

        [JsonProperty(PropertyName = "meta", Required = Required.Default)]
        public Dictionary<string,object> Meta { get; set; }
    }
}
