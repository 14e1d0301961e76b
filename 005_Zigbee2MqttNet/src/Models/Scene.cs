using Newtonsoft.Json;

namespace Zigbee2MqttNet.Models
{
    /// <summary>
    /// Device scene as part of the device endpoint
    /// </summary>
    public class Scene
    {
        /// <summary>
        /// Scene id within a group or endpoint; the example values reach 65535.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "id", Required = Newtonsoft.Json.Required.Default)]
        public int Id { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "name", Required = Newtonsoft.Json.Required.Default)]
        public string Name { get; set; }
    }

}
