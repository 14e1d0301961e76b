using System;
using System.Collections.Generic;
using Zigbee2MqttNet.Models;
using Zigbee2MqttNet.Models.Devices;

namespace Zigbee2MqttNet.Events
{
    /// <summary>
    /// A log entry the bridge published on its logging topic.
    /// </summary>
    public class ServerLoggingEventArgs : EventArgs
    {
        public BridgeLogging LogEntry { get; set; }
    }

    /// <summary>
    /// A message of this client's own log.
    /// </summary>
    public class ClientLoggingEventArgs : EventArgs
    {
        public ELogLevel Level { get; set; }
        public string Message { get; set; }
    }

    /// <summary>
    /// State values a device published under its friendly name.
    /// </summary>
    public class DeviceUpdateEventArgs : EventArgs
    {
        public string DeviceFriendlyName { get; set; }
        public Dictionary<string, object> Values { get; set; }
    }

    public class DeviceEventEventArgs : EventArgs
    {
        public BridgeEvent Event { get; set; }
    }

    /// <summary>
    /// State is "online" or "offline".
    /// </summary>
    public class DeviceAvailabilityEventArgs : EventArgs
    {
        public string DeviceFriendlyName { get; set; }
        public string State { get; set; }
    }

    public class DeviceDefinitionListEventArgs : EventArgs
    {
        public List<Device> Devices { get; set; }
    }

    public class GroupDefinitionListEventArgs : EventArgs
    {
        public List<Group> Groups { get; set; }
    }

    public class BridgeStateEventArgs : EventArgs
    {
        public string State { get; set; }
    }

    /// <summary>
    /// A scene recalled on a device or group, by its friendly name.
    /// </summary>
    public class SceneRecallEventArgs : EventArgs
    {
        public string FriendlyName { get; set; }
        public int SceneId { get; set; }
    }
}
