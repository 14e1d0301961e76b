/*
 * Maps one entry of the device list published on bridge/devices, which the client deserializes as
 * a list and keeps in its Devices property. Plain fields carry identity, power source and
 * interview status. Definition nests the model data and its exposes, which is why the client
 * passes ExposeJsonConverter for that read. Fields absent from the JSON keep their defaults, so
 * bool flags read false and NetworkAddress reads 0.
 */
using Zigbee2MqttNet.ModelsDevices;
using Zigbee2MqttNet.Models.Devices.Exposes;
using Newtonsoft.Json;
using System.Collections.Generic;

namespace Zigbee2MqttNet.Models.Devices
{
    /// <summary>
    /// Representing a device on the zigbee network (Sample device JSON)
    /// [{"date_code":"20150910","ieee_address":"0xf4b3b1fffe161b73","interview_completed":true,"interviewing":false,"network_address":23599,"options":{"retain":true},"supported":true,"type":"Router","friendly_name":"0xf4b3b1fffe161b73","model":"933-33-003","vendor":"Sylvania(LEDVANCE)","description":"Landscape LEDVANCE 4058075051829 Outdoor String Lights, Multicolor","supports_ota":false,"manufacturerName":"Sylvania",
    /// "powerSource":"Mains (single phase)",
    /// "modelID":"93333003",
    /// "endpoints":[
    ///     {"clusters":{"input":["genBasic","lightingColorCtrl","touchlink","genOta"],"output":["genScenes"]},
    ///     "configured_reportings":[],"deviceIeeeAddress":"0xf4b3b1fffe161b73","deviceNetworkAddress":23599,"epId":1,
    ///     "profId":260,"scenes":[
    ///         {"id":1,"name":"Зеленый"},{"id":15638,"name":"Random"},{"id":15639,"name":"Random"},
    ///         {"id":65535,"name":"Random"},...]}],
    /// "softwareBuildID":"108393095",
    /// "disabled":false}]
    /// </summary>
    public class Device
    {
        [JsonProperty(PropertyName = "ieee_address", Required = Required.Default)]
        public string IeeeAddress { get; set; }

        [JsonProperty(PropertyName = "type", Required = Required.Default)]
        public string Type { get; set; }

        [JsonProperty(PropertyName = "network_address", Required = Required.Default)]
        public int NetworkAddress { get; set; }

        [JsonProperty(PropertyName = "supported", Required = Required.Default)]
        public bool Supported { get; set; }

        [JsonProperty(PropertyName = "disabled", Required = Required.Default)]
        public bool Disabled { get; set; }

        /// <summary>
        /// The client builds device topics from this name: base topic "zigbee2mqtt" and name "lamp"
        /// give "zigbee2mqtt/lamp/set". Update, availability and scene events report the same name.
        /// </summary>
        [JsonProperty(PropertyName = "friendly_name", Required = Required.Default)]
        public string FriendlyName { get; set; }

        /// <summary>
        /// Keys are the property names of the endpoints JSON object; each value keeps only that
        /// endpoint's scene list.
        /// </summary>
        [JsonProperty(PropertyName = "endpoints", Required = Required.Default)]
        public Dictionary<string, Endpoint> Endpoints { get; set; }

        /// <summary>
        /// Null when the JSON has no definition entry.
        /// </summary>
        [JsonProperty(PropertyName = "definition", Required = Required.Default)]
        public DeviceDefinition Definition { get; set; }

        [JsonProperty(PropertyName = "power_source", Required = Required.Default)]
        public string PowerSource { get; set; }

        [JsonProperty(PropertyName = "software_build_id", Required = Required.Default)]
        public string SoftwareBuildId { get; set; }

        [JsonProperty(PropertyName = "manufacturer", Required = Required.Default)]
        public string Manufacturer { get; set; }

        [JsonProperty(PropertyName = "model_id", Required = Required.Default)]
        public string ModelId { get; set; }

        [JsonProperty(PropertyName = "date_code", Required = Required.Default)]
        public string DateCode { get; set; }

        /// <summary>
        /// Interviewing and InterviewCompleted are separate flags, so both read false when neither
        /// is present.
        /// </summary>
        [JsonProperty(PropertyName = "interviewing", Required = Required.Default)]
        public bool Interviewing { get; set; }

        [JsonProperty(PropertyName = "interview_completed", Required = Required.Default)]
        public bool InterviewCompleted { get; set; }
    }
}
