using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Zigbee2MqttNet.Models.Devices
{
    /// <summary>
    /// Bridge log levels, read from and written as the bridge's strings; "warn" is read as Warn too.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum ELogLevel
    {
        [EnumMember(Value = "debug")] Debug,
        [EnumMember(Value = "info")] Info,
        [EnumMember(Value = "warning")] Warn,
        [EnumMember(Value = "error")] Error,
    }
}
