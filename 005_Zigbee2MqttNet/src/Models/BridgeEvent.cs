using Zigbee2MqttNet.Models.Devices;
using System;

namespace Zigbee2MqttNet.Models
{
    /// <summary>
    /// A bridge event based on OpenHab binding event like
    /// { "type": "leave", "data": { "friendly_name": "0x00124b00245a04ea", "ieee_address": "0x00124b00245a04ea" } }
    /// </summary>
    public class BridgeEvent
    {
        /// <summary>
        /// An event type not defined in EEventType makes deserialising throw.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "type", Required = Newtonsoft.Json.Required.Default)]
        public EEventType Type { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "data", Required = Newtonsoft.Json.Required.Default)]
        public BridgeEventDeviceData Data { get; set; }
    }

    /// <summary>
    /// Bridge event data
    /// https://github.com/Koenkk/zigbee2mqtt/blob/31c57de83978de338faa0ffb490078370d316d00/lib/extension/bridge.js#L232
    /// </summary>
    public class BridgeEventDeviceData
    {
        /// <summary>
        /// Data for device events such as joins, leaves and interviews.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "ieee_address", Required = Newtonsoft.Json.Required.Default)]
        public string IeeeAddress { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "friendly_name", Required = Newtonsoft.Json.Required.Default)]
        public string FriendlyName { get; set; }

        /// <summary>
        /// Optional status value like 'started'
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "status", Required = Newtonsoft.Json.Required.Default)]
        public string Status { get; set; }

        /// <summary>
        /// Optional device definition in format { "definition":{"description":"Hue white and color ambiance E26/E27/E14","model":"9290012573A (Hue White Color)","supports_ota":true,"vendor":"Philips"}}
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "definition", Required = Newtonsoft.Json.Required.Default)]
        public DeviceDefinition DeviceDefinition { get; set; }
    }
}
