/*
 * Holds the bridge state text; IsBridgeOnline compares it with "online".
 */
using System;

namespace Zigbee2MqttNet.Models
{
    public class BridgeState
    {

        [Newtonsoft.Json.JsonProperty(PropertyName = "state", Required = Newtonsoft.Json.Required.Default)]
        public String State { get; set; }
    }
}
