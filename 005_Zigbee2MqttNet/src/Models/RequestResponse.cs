/*
 * Maps a reply on a bridge/response topic. SendRequestAndWaitForResponse matches Transaction to
 * the id it sent, treats any Status other than "ok" as a failure with Error as the message, and
 * returns Data untyped.
 */
namespace Zigbee2MqttNet.Models
{
    public class RequestResponse
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "status", Required = Newtonsoft.Json.Required.Default)]
        public string Status { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "transaction", Required = Newtonsoft.Json.Required.Default)]
        public string Transaction { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "error", Required = Newtonsoft.Json.Required.Default)]
        public string Error { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "data", Required = Newtonsoft.Json.Required.Default)]
        public object Data { get; set; }
    }
}
