/*
 * Describes what kind of device a node is: model, vendor and description text, plus lists of
 * exposed features and options. It appears both inside Device and inside bridge event data.
 */
using System.Collections.Generic;
using Zigbee2MqttNet.Models.Devices.Exposes;
using Newtonsoft.Json;

namespace Zigbee2MqttNet.Models.Devices
{
    /// <summary>
    /// Representing a device definition 
    /// </summary>
    public class DeviceDefinition
    {
        [JsonProperty(PropertyName = "model", Required = Required.Default)]
        public string Model { get; set; }

        [JsonProperty(PropertyName = "vendor", Required = Required.Default)]
        public string Vendor { get; set; }

        [JsonProperty(PropertyName = "description", Required = Required.Default)]
        public string Description { get; set; }

        /// <summary>
        /// Both lists hold ExposeBase entries; the client registers ExposeJsonConverter for the
        /// reads that reach this type.
        /// </summary>
        [JsonProperty(PropertyName = "exposes", Required = Required.Default)]
        public List<ExposeBase> Exposes { get; set; }

        [JsonProperty(PropertyName = "options", Required = Required.Default)]
        public List<ExposeBase> Options { get; set; }
    }
}
