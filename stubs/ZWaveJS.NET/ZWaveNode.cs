// Stand-in for the ZWaveJS.NET client library: one node as the Z-Wave JS server reports it, with its commands and events.
using System;
using System.Linq;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ZWaveJS.NET.Enums;

namespace ZWaveJS.NET
{
    public class ZWaveNode
    {
        public delegate void NodeEvent(ZWaveNode node);
        public delegate void NodeInterviewFailedEvent(ZWaveNode node, NodeInterviewFailedEventArgs args);
        public delegate void ValueAddedEvent(ZWaveNode node, ValueAddedArgs args);
        public delegate void ValueUpdatedEvent(ZWaveNode node, ValueUpdatedArgs args);
        public delegate void ValueNotificationEvent(ZWaveNode node, ValueNotificationArgs args);
        public delegate void NotificationEvent(ZWaveNode node, int ccId, JObject args);
        public delegate void MetadataUpdatedEvent(ZWaveNode node, MetadataUpdatedArgs args);
        public delegate void FirmwareUpdateProgressEvent(ZWaveNode node, NodeFirmwareUpdateProgressArgs args);

        public event NodeEvent NodeReady;
        public event NodeEvent NodeInterviewStarted;
        public event NodeEvent NodeInterviewCompleted;
        public event NodeInterviewFailedEvent NodeInterviewFailed;
        public event NodeEvent NodeAwake;
        public event NodeEvent NodeAsleep;
        public event NodeEvent NodeAlive;
        public event NodeEvent NodeDead;
        public event ValueAddedEvent ValueAdded;
        public event ValueUpdatedEvent ValueUpdated;
        public event ValueNotificationEvent ValueNotification;
        public event NotificationEvent Notification;
        public event MetadataUpdatedEvent MetadataUpdated;
        public event FirmwareUpdateProgressEvent FirmwareUpdateProgress;

        private readonly Driver _driver;

        public int id { get; private set; }
        public string name { get; private set; }
        public string location { get; private set; }
        public bool ready { get; private set; }
        public NodeStatus status { get; private set; }
        public bool isListening { get; private set; }
        /// <summary>A bool, or a string such as "1000ms" for nodes that report the wake-up beam rate.</summary>
        public object isFrequentListening { get; private set; }
        public bool isControllerNode { get; private set; }
        public int manufacturerId { get; private set; }
        public int productId { get; private set; }
        public int productType { get; private set; }
        public string firmwareVersion { get; private set; }
        public DeviceClass deviceClass { get; private set; }
        public DeviceConfig deviceConfig { get; private set; }
        public Endpoint[] endpoints { get; private set; }

        internal ZWaveNode(Driver driver, JObject state)
        {
            _driver = driver;
            Update(state);
        }

        internal void Update(JObject s)
        {
            id = (int)s["nodeId"];
            name = (string)s["name"];
            location = (string)s["location"];
            ready = (bool?)s["ready"] ?? false;
            status = (NodeStatus)((int?)s["status"] ?? 0);
            isListening = (bool?)s["isListening"] ?? false;
            var fl = s["isFrequentListening"];
            isFrequentListening = fl == null || fl.Type == JTokenType.Null ? null : fl.Type == JTokenType.Boolean ? (object)(bool)fl : (string)fl;
            isControllerNode = (bool?)s["isControllerNode"] ?? false;
            manufacturerId = (int?)s["manufacturerId"] ?? 0;
            productId = (int?)s["productId"] ?? 0;
            productType = (int?)s["productType"] ?? 0;
            firmwareVersion = (string)s["firmwareVersion"];
            deviceClass = s["deviceClass"]?.Type == JTokenType.Object ? s["deviceClass"].ToObject<DeviceClass>() : null;
            deviceConfig = s["deviceConfig"]?.Type == JTokenType.Object ? s["deviceConfig"].ToObject<DeviceConfig>() : null;
            endpoints = s["endpoints"]?.ToObject<Endpoint[]>() ?? new Endpoint[0];
        }

        public Endpoint GetEndpoint(int index)
        {
            return endpoints?.FirstOrDefault(e => e.index == index);
        }

        internal void HandleEvent(string name, JObject ev)
        {
            var args = ev["args"] as JObject;
            switch (name)
            {
                case "ready":
                    if (ev["nodeState"] is JObject st) Update(st);
                    ready = true;
                    NodeReady?.Invoke(this);
                    break;
                case "interview started":
                    NodeInterviewStarted?.Invoke(this);
                    break;
                case "interview completed":
                    NodeInterviewCompleted?.Invoke(this);
                    break;
                case "interview failed":
                    NodeInterviewFailed?.Invoke(this, args?.ToObject<NodeInterviewFailedEventArgs>() ?? new NodeInterviewFailedEventArgs());
                    break;
                case "wake up":
                    status = NodeStatus.Awake;
                    NodeAwake?.Invoke(this);
                    break;
                case "sleep":
                    status = NodeStatus.Asleep;
                    NodeAsleep?.Invoke(this);
                    break;
                case "alive":
                    status = NodeStatus.Alive;
                    NodeAlive?.Invoke(this);
                    break;
                case "dead":
                    status = NodeStatus.Dead;
                    NodeDead?.Invoke(this);
                    break;
                case "value added":
                    ValueAdded?.Invoke(this, args?.ToObject<ValueAddedArgs>());
                    break;
                case "value updated":
                    ValueUpdated?.Invoke(this, args?.ToObject<ValueUpdatedArgs>());
                    break;
                case "value notification":
                    ValueNotification?.Invoke(this, args?.ToObject<ValueNotificationArgs>());
                    break;
                case "notification":
                    Notification?.Invoke(this, (int?)ev["ccId"] ?? 0, args);
                    break;
                case "metadata updated":
                    MetadataUpdated?.Invoke(this, args?.ToObject<MetadataUpdatedArgs>());
                    break;
                case "firmware update progress":
                    FirmwareUpdateProgress?.Invoke(this, ev["progress"]?.ToObject<NodeFirmwareUpdateProgressArgs>());
                    break;
            }
        }

        private Task<JObject> Command(string command, JObject args = null)
        {
            args = args ?? new JObject();
            args["nodeId"] = id;
            return _driver.Command(command, args);
        }

        public async Task<CMDResult> GetDefinedValueIDs()
        {
            return Driver.ToResult(await Command("node.get_defined_value_ids"), o => o["valueIds"]?.ToObject<ValueID[]>() ?? new ValueID[0]);
        }

        public async Task<CMDResult> GetValue(ValueID valueId)
        {
            return Driver.ToResult(await Command("node.get_value", new JObject { ["valueId"] = valueId.ToJson() }));
        }

        public async Task<CMDResult> PollValue(ValueID valueId)
        {
            return Driver.ToResult(await Command("node.poll_value", new JObject { ["valueId"] = valueId.ToJson() }));
        }

        public async Task<CMDResult> GetValueMetadata(ValueID valueId)
        {
            return Driver.ToResult(await Command("node.get_value_metadata", new JObject { ["valueId"] = valueId.ToJson() }), o => o.ToObject<ValueMetadata>());
        }

        /// <summary>Fails when the server reports that the node did not take the value (set value status other than working or success).</summary>
        public async Task<CMDResult> SetValue(ValueID valueId, object value)
        {
            var res = Driver.ToResult(await Command("node.set_value", new JObject { ["valueId"] = valueId.ToJson(), ["value"] = value == null ? JValue.CreateNull() : JToken.FromObject(value) }));
            var status = (int?)((res.ResultPayload as JObject)?["result"]?["status"]);
            if (res.Success && status.HasValue && status != 1 && status < 0xFE)
                return CMDResult.Fail(status.ToString(), (string)((JObject)res.ResultPayload)["result"]["message"] ?? $"Set value failed with status {status}");
            return res;
        }

        public async Task<CMDResult> RefreshValues()
        {
            return Driver.ToResult(await Command("node.refresh_values"));
        }

        public async Task<CMDResult> RefreshCCValues(int commandClass)
        {
            return Driver.ToResult(await Command("node.refresh_cc_values", new JObject { ["commandClass"] = commandClass }));
        }

        public async Task<CMDResult> RefreshInfo()
        {
            return Driver.ToResult(await Command("node.refresh_info"));
        }

        /// <summary>Calls a CC API method on the root endpoint; the payload holds the method's "response".</summary>
        public async Task<CMDResult> InvokeCCAPI(int commandClass, string methodName, params object[] args)
        {
            return Driver.ToResult(await Command("endpoint.invoke_cc_api", new JObject
            {
                ["endpoint"] = 0,
                ["commandClass"] = commandClass,
                ["methodName"] = methodName,
                ["args"] = JArray.FromObject(args ?? new object[0]),
            }));
        }

        public async Task<CMDResult> ZWJSS_SetRawConfigParameterValue(int parameter, int value, int valueSize, ConfigValueFormat valueFormat)
        {
            return Driver.ToResult(await Command("node.set_raw_config_parameter_value", new JObject
            {
                ["parameter"] = parameter,
                ["value"] = value,
                ["valueSize"] = valueSize,
                ["valueFormat"] = (int)valueFormat,
            }));
        }

        public async Task<CMDResult> SetName(string name, bool updateCC)
        {
            var r = Driver.ToResult(await Command("node.set_name", new JObject { ["name"] = name ?? "", ["updateCC"] = updateCC }));
            if (r.Success) this.name = name;
            return r;
        }

        public async Task<CMDResult> SetLocation(string location, bool updateCC)
        {
            var r = Driver.ToResult(await Command("node.set_location", new JObject { ["location"] = location ?? "", ["updateCC"] = updateCC }));
            if (r.Success) this.location = location;
            return r;
        }

        /// <summary>The payload is true when the node answered.</summary>
        public async Task<CMDResult> Ping()
        {
            return Driver.ToResult(await Command("node.ping"), o => (bool?)o["responded"] ?? false);
        }

        /// <summary>The payload is a NodeFirmwareUpdateResultArgs.</summary>
        public async Task<CMDResult> UpdateFirmware(FirmwareUpdate[] updates)
        {
            var list = new JArray(updates.Select(u => new JObject { ["filename"] = u.filename, ["file"] = Convert.ToBase64String(u.file) }));
            return Driver.ToResult(await Command("node.update_firmware", new JObject { ["updates"] = list }),
                o => o["result"]?.ToObject<NodeFirmwareUpdateResultArgs>());
        }

        public async Task<CMDResult> AbortFirmwareUpdate()
        {
            return Driver.ToResult(await Command("node.abort_firmware_update"));
        }

        public async Task<CMDResult> ManuallyIdleNotificationValue(ValueID valueId)
        {
            return Driver.ToResult(await Command("node.manually_idle_notification_value", new JObject { ["valueId"] = valueId.ToJson() }));
        }
    }
}
