/*
 * Keeps only the scene list of a device endpoint; any other endpoint data in the JSON is ignored.
 */
using System.Collections.Generic;
using Zigbee2MqttNet.Models;
using Newtonsoft.Json;
using Zigbee2MqttNet.Models.Devices.Exposes;
using Newtonsoft.Json.Converters;

namespace Zigbee2MqttNet.ModelsDevices
{
    public class Endpoint
    {
        [JsonProperty(PropertyName = "scenes", Required = Required.Default)]
        public List<Scene> Scenes { get; set; }
    }
}
