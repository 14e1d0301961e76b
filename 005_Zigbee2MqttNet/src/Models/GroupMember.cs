/*
 * Identifies one group member as a device IEEE address plus an integer endpoint; an absent
 * endpoint reads 0.
 */
namespace Zigbee2MqttNet.Models
{
    public class GroupMember
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "ieee_address", Required = Newtonsoft.Json.Required.Default)]
        public string IeeeAddress { get; set; }
        [Newtonsoft.Json.JsonProperty(PropertyName = "endpoint", Required = Newtonsoft.Json.Required.Default)]
        public int Endpoint { get; set; }
    }
}
