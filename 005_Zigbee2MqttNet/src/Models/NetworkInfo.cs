/*
 * Holds the network data from bridge info, with channel and PAN id as numbers.
 */
using System;

namespace Zigbee2MqttNet.Models
{
    public class NetworkInfo
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "channel", Required = Newtonsoft.Json.Required.Default)]
        public int Channel { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "pan_id", Required = Newtonsoft.Json.Required.Default)]
        public Int64 PanId { get; set; }

        /// <summary>
        /// Typed as object, so Json.NET keeps whatever value the bridge sends without converting
        /// it.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "extended_pan_id", Required = Newtonsoft.Json.Required.Default)]
        public Object ExtendedPanID { get; set; }
    }
}
