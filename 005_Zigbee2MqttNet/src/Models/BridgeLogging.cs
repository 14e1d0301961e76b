/*
 * Holds one log entry from the bridge/logging topic, which the client passes on through
 * ServerLoggingEvent.
 */
using Zigbee2MqttNet.Models.Devices;

namespace Zigbee2MqttNet.Models
{
    public class BridgeLogging
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "level", Required = Newtonsoft.Json.Required.Default)]
        public ELogLevel Level { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "message", Required = Newtonsoft.Json.Required.Default)]
        public string Message { get; set; }
    }
}
