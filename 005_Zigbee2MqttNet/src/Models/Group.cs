/*
 * Maps one entry of the group list from bridge/groups, which the client keeps in its Groups
 * property.
 */
using Zigbee2MqttNet.Models;
using System.Collections.Generic;

namespace Zigbee2MqttNet.Models
{
    public class Group
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "id", Required = Newtonsoft.Json.Required.Default)]
        public string Id { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "friendly_name", Required = Newtonsoft.Json.Required.Default)]
        public string FriendlyName { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "scenes", Required = Newtonsoft.Json.Required.Default)]
        public List<Scene> Scenes { get; set; }
        /// <summary>
        /// Each member names a device by IEEE address together with an endpoint number, not by
        /// friendly name.
        /// </summary>
        [Newtonsoft.Json.JsonProperty(PropertyName = "members", Required = Newtonsoft.Json.Required.Default)]
        public List<GroupMember> Members { get; set; }
    }

}
