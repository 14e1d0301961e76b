using System.Runtime.Serialization;

namespace Zigbee2MqttNet.Models.Devices
{
    /// <summary>
    /// Types of the bridge's device events, read from the bridge's strings.
    /// </summary>
    public enum EEventType
    {
        [EnumMember(Value = "device_joined")] Joined,
        [EnumMember(Value = "device_interview")] Interview,
        [EnumMember(Value = "device_announce")] Announce,
        [EnumMember(Value = "device_leave")] Leave,
    }
}
