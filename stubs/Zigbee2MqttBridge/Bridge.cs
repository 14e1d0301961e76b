// Stand-in for a zigbee2mqtt bridge with its radio and devices (none can be had here): simulated devices from a JSON file, bridge topics and requests over MQTT (MQTTnet 5).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using MQTTnet;
using MQTTnet.Server;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Zigbee2MqttBridge
{
    /// <summary>
    /// Publishes retained bridge state, info, devices, groups and availability from its state,
    /// answers bridge requests with responses carrying the transaction, applies /set to device
    /// state and publishes it under the friendly name, and lets the "joinable" devices of the file
    /// join while joining is open.
    /// </summary>
    public class Bridge : IDisposable
    {
        private static readonly string[] LogLevels = { "debug", "info", "warning", "error" };

        private readonly string _host, _baseTopic;
        private readonly int _port;
        private readonly JObject _info;
        private readonly List<JObject> _devices, _groups, _joinable;
        private readonly object _lock = new object();
        private readonly Timer _permitJoinTimer;
        private IMqttClient _client;
        private bool _permitJoin;
        private DateTime _permitJoinEnd;

        /// <summary>Pause between the steps of a simulated join and interview.</summary>
        public TimeSpan JoinStepDelay { get; set; } = TimeSpan.FromMilliseconds(300);

        public Bridge(string devicesFile, string host, int port, string baseTopic = "zigbee2mqtt")
        {
            JObject file = JObject.Parse(File.ReadAllText(devicesFile));
            _info = (JObject)file["info"];
            _devices = file["devices"].Children<JObject>().ToList();
            _groups = file["groups"]?.Children<JObject>().ToList() ?? new List<JObject>();
            _joinable = file["joinable"]?.Children<JObject>().ToList() ?? new List<JObject>();
            _host = host;
            _port = port;
            _baseTopic = baseTopic;
            _permitJoinTimer = new Timer(_ => _ = CloseJoinAsync());
        }

        /// <summary>
        /// MQTT broker on 127.0.0.1 for tries and tests.
        /// </summary>
        public static async Task<MqttServer> StartBrokerAsync(int port)
        {
            var options = new MqttServerOptionsBuilder()
                .WithDefaultEndpoint()
                .WithDefaultEndpointBoundIPAddress(IPAddress.Loopback)
                .WithDefaultEndpointBoundIPV6Address(IPAddress.IPv6Loopback)
                .WithDefaultEndpointPort(port)
                .Build();
            var server = new MqttServerFactory().CreateMqttServer(options);
            await server.StartAsync();
            return server;
        }

        public async Task StartAsync()
        {
            _client = new MqttClientFactory().CreateMqttClient();
            _client.ApplicationMessageReceivedAsync += OnMessageAsync;
            var options = new MqttClientOptionsBuilder()
                .WithClientId("zigbee2mqtt-bridge-" + Guid.NewGuid().ToString("N"))
                .WithTcpServer(_host, _port)
                .WithWillTopic(_baseTopic + "/bridge/state")
                .WithWillPayload("{\"state\":\"offline\"}")
                .WithWillRetain(true)
                .Build();
            await _client.ConnectAsync(options);
            await _client.SubscribeAsync(new MqttClientSubscribeOptionsBuilder()
                .WithTopicFilter(_baseTopic + "/bridge/request/#")
                .WithTopicFilter(_baseTopic + "/+/set")
                .WithTopicFilter(_baseTopic + "/+/get")
                .Build());
            await PublishAllAsync();
        }

        public async Task StopAsync()
        {
            if (_client?.IsConnected != true) return;
            await PublishAsync("bridge/state", new JObject { ["state"] = "offline" }, true);
            await _client.DisconnectAsync(new MqttClientDisconnectOptions());
        }

        public void Dispose()
        {
            _permitJoinTimer.Dispose();
            _client?.Dispose();
        }

        private async Task PublishAllAsync()
        {
            await PublishAsync("bridge/state", new JObject { ["state"] = "online" }, true);
            await PublishInfoAsync();
            await PublishListsAsync();
            List<JObject> devices;
            lock (_lock) devices = _devices.Where(d => (string)d["type"] != "Coordinator").ToList();
            foreach (var dev in devices)
            {
                await PublishAvailabilityAsync(dev);
                if (dev["state"] is JObject state) await PublishAsync((string)dev["friendly_name"], state);
            }
        }

        private async Task OnMessageAsync(MqttApplicationMessageReceivedEventArgs e)
        {
            string rest = e.ApplicationMessage.Topic.Substring(_baseTopic.Length + 1);
            string payload = e.ApplicationMessage.ConvertPayloadToString();
            try
            {
                JObject values = string.IsNullOrWhiteSpace(payload) ? new JObject() : JObject.Parse(payload);
                if (rest.StartsWith("bridge/request/"))
                {
                    await HandleRequestAsync(rest.Substring("bridge/request/".Length), values);
                }
                else if (rest.EndsWith("/set"))
                {
                    await HandleSetAsync(rest.Substring(0, rest.Length - 4), values);
                }
                else if (rest.EndsWith("/get"))
                {
                    await HandleGetAsync(rest.Substring(0, rest.Length - 4));
                }
            }
            catch (Exception ex)
            {
                await LogAsync("error", $"Failed to handle '{e.ApplicationMessage.Topic}': {ex.Message}");
            }
        }

        #region Bridge requests

        private async Task HandleRequestAsync(string request, JObject req)
        {
            var response = new JObject();
            try
            {
                switch (request)
                {
                    case "permit_join": response["data"] = await PermitJoinAsync(req); break;
                    case "device/rename": response["data"] = await RenameDeviceAsync(req); break;
                    case "device/remove": response["data"] = await RemoveDeviceAsync(req); break;
                    case "options": response["data"] = await SetOptionsAsync(req); break;
                    // Restart only answers ok and then, further down, republishes offline followed
                    // by all retained state after JoinStepDelay, whereas zigbee2mqtt really
                    // restarts its process.
                    case "restart": response["data"] = new JObject(); break;
                    // Only five bridge requests are known here. Any other request, such as group
                    // or device options requests that zigbee2mqtt handles, gets an error response.
                    default: throw new InvalidOperationException($"Request '{request}' is not supported");
                }
                response["status"] = "ok";
            }
            catch (InvalidOperationException ex)
            {
                response["data"] = new JObject();
                response["status"] = "error";
                response["error"] = ex.Message;
                await LogAsync("error", ex.Message);
            }
            if (req["transaction"] != null) response["transaction"] = req["transaction"];
            await PublishAsync("bridge/response/" + request, response);
            if (request == "restart" && (string)response["status"] == "ok")
            {
                await PublishAsync("bridge/state", new JObject { ["state"] = "offline" }, true);
                await Task.Delay(JoinStepDelay);
                await PublishAllAsync();
            }
        }

        private async Task<JToken> PermitJoinAsync(JObject req)
        {
            int time = req.Value<int?>("time") ?? 254;
            lock (_lock)
            {
                _permitJoin = time > 0;
                _permitJoinEnd = DateTime.UtcNow.AddSeconds(time);
                _permitJoinTimer.Change(_permitJoin ? time * 1000 : Timeout.Infinite, Timeout.Infinite);
            }
            await LogAsync("info", _permitJoin ? $"Zigbee: allowing new devices to join for {time} seconds." : "Zigbee: disabling joining new devices.");
            await PublishInfoAsync();
            if (_permitJoin) _ = Task.Run(JoinDevicesAsync);
            return new JObject { ["time"] = time };
        }

        private async Task CloseJoinAsync()
        {
            lock (_lock) _permitJoin = false;
            await LogAsync("info", "Zigbee: disabling joining new devices.");
            await PublishInfoAsync();
        }

        private async Task<JToken> RenameDeviceAsync(JObject req)
        {
            string from = (string)req["from"], to = (string)req["to"];
            JObject dev;
            lock (_lock)
            {
                dev = FindDevice(from) ?? throw new InvalidOperationException($"Device '{from}' does not exist");
                if (FindDevice(to) != null || FindGroup(to) != null) throw new InvalidOperationException($"friendly_name '{to}' is already in use");
                from = (string)dev["friendly_name"];
                dev["friendly_name"] = to;
            }
            await PublishAsync(from + "/availability", "", true);
            await PublishListsAsync();
            await PublishAvailabilityAsync(dev);
            await LogAsync("info", $"Successfully renamed '{from}' to '{to}'");
            return new JObject { ["from"] = from, ["to"] = to };
        }

        private async Task<JToken> RemoveDeviceAsync(JObject req)
        {
            string id = (string)req["id"];
            // The block flag is only echoed in the response and the log. Zigbee2mqtt also puts a
            // blocked device on its blocklist so that it cannot join again.
            bool force = req.Value<bool?>("force") ?? false, block = req.Value<bool?>("block") ?? false;
            JObject dev;
            lock (_lock)
            {
                dev = FindDevice(id);
                if (dev == null || (string)dev["type"] == "Coordinator") throw new InvalidOperationException($"Device '{id}' does not exist");
                // Without force the device must answer the leave request, which an unavailable one does not.
                if (!force && dev.Value<bool?>("available") == false)
                    throw new InvalidOperationException($"Failed to remove device '{dev["friendly_name"]}' (block: {block}, force: {force}): device did not answer the leave request");
                _devices.Remove(dev);
                foreach (var g in _groups)
                    foreach (var m in g["members"].Children<JObject>().Where(m => (string)m["ieee_address"] == (string)dev["ieee_address"]).ToList())
                        m.Remove();
            }
            await PublishAsync(dev["friendly_name"] + "/availability", "", true);
            await LogAsync("info", $"Successfully removed device '{dev["friendly_name"]}' (block: {block}, force: {force})");
            await PublishListsAsync();
            return new JObject { ["id"] = id, ["block"] = block, ["force"] = force };
        }

        private async Task<JToken> SetOptionsAsync(JObject req)
        {
            if (!(req["options"] is JObject options)) throw new InvalidOperationException("No options given");
            string level = (string)options.SelectToken("advanced.log_level");
            if (level != null && !LogLevels.Contains(level)) throw new InvalidOperationException($"advanced.log_level must be one of {string.Join(", ", LogLevels)}");
            lock (_lock) ((JObject)_info["config"]).Merge(options);
            await PublishInfoAsync();
            // Restart_required is always false here, while zigbee2mqtt reports true when a changed
            // option needs a restart to take effect.
            return new JObject { ["restart_required"] = false };
        }

        /// <summary>
        /// While joining is open, each joinable device joins, is interviewed and is added to the
        /// device list, one after another.
        /// </summary>
        private async Task JoinDevicesAsync()
        {
            while (true)
            {
                await Task.Delay(JoinStepDelay);
                JObject dev, joining;
                lock (_lock)
                {
                    if (!_permitJoin || _joinable.Count == 0) return;
                    dev = _joinable[0];
                    _joinable.RemoveAt(0);
                    joining = (JObject)dev.DeepClone();
                    joining["supported"] = false;
                    joining["definition"] = null;
                    joining["interviewing"] = true;
                    joining["interview_completed"] = false;
                    _devices.Add(joining);
                }
                var data = new JObject { ["friendly_name"] = dev["friendly_name"], ["ieee_address"] = dev["ieee_address"] };
                await LogAsync("info", $"Device '{dev["friendly_name"]}' joined");
                await PublishAsync("bridge/event", new JObject { ["type"] = "device_joined", ["data"] = data });
                await PublishAsync("bridge/event", new JObject { ["type"] = "device_interview", ["data"] = new JObject(data) { ["status"] = "started" } });
                await PublishListsAsync();
                await Task.Delay(JoinStepDelay);
                lock (_lock) _devices[_devices.IndexOf(joining)] = dev;
                await LogAsync("info", $"Successfully interviewed '{dev["friendly_name"]}', device has successfully been paired");
                await PublishAsync("bridge/event", new JObject
                {
                    ["type"] = "device_interview",
                    ["data"] = new JObject(data) { ["status"] = "successful", ["supported"] = true, ["definition"] = dev["definition"] }
                });
                await PublishListsAsync();
                await PublishAvailabilityAsync(dev);
            }
        }

        #endregion Bridge requests

        #region Device commands

        private async Task HandleSetAsync(string entity, JObject values)
        {
            JObject dev, group;
            List<JObject> targets;
            lock (_lock)
            {
                dev = FindDevice(entity);
                group = dev == null ? FindGroup(entity) : null;
                targets = dev != null ? new List<JObject> { dev }
                    : group?["members"].Select(m => FindDevice((string)m["ieee_address"])).Where(d => d != null).ToList();
            }
            if (targets == null)
            {
                await LogAsync("error", $"Entity '{entity}' is unknown");
                return;
            }
            var errors = new List<string>();
            lock (_lock)
            {
                foreach (var p in values.Properties())
                {
                    if (p.Name == "scene_recall")
                    {
                        var scenes = group != null ? group["scenes"] : dev.SelectTokens("endpoints.*.scenes[*]");
                        // A scene recall is only checked for an existing scene id and changes no
                        // state, unlike a real recall, where the devices take on the state stored
                        // in the scene.
                        if (!scenes.Any(s => (int)s["id"] == (int)p.Value)) errors.Add($"Scene {p.Value} does not exist on '{entity}'");
                        continue;
                    }
                    var applied = targets.Where(t => WritableProperties(t["definition"]?["exposes"]).Contains(p.Name)).ToList();
                    if (applied.Count == 0) errors.Add($"No converter available for '{p.Name}' ({p.Value.ToString(Formatting.None)}) on '{entity}'");
                    foreach (var t in applied) Apply((JObject)(t["state"] ??= new JObject()), p);
                    if (group != null && applied.Count > 0) Apply((JObject)(group["state"] ??= new JObject()), p);
                }
            }
            foreach (var err in errors) await LogAsync("error", err);
            foreach (var t in targets) await PublishAsync((string)t["friendly_name"], t["state"] ?? new JObject());
            if (group?["state"] != null) await PublishAsync(entity, group["state"]);
        }

        private static void Apply(JObject state, JProperty p)
        {
            if (p.Name == "state" && ((string)p.Value).ToUpperInvariant() == "TOGGLE")
            {
                state["state"] = (string)state["state"] == "ON" ? "OFF" : "ON";
            }
            else if (p.Value is JObject obj && state[p.Name] is JObject current)
            {
                current.Merge(obj);
            }
            else
            {
                state[p.Name] = p.Name == "state" ? ((string)p.Value).ToUpperInvariant() : p.Value.DeepClone();
            }
        }

        /// <summary>
        /// The payload of a /get is ignored and the stored state is republished as is, whereas
        /// zigbee2mqtt reads the requested attributes from the device and publishes what it
        /// answers.
        /// </summary>
        private async Task HandleGetAsync(string entity)
        {
            JObject target;
            lock (_lock) target = FindDevice(entity) ?? FindGroup(entity);
            if (target == null)
            {
                await LogAsync("error", $"Entity '{entity}' is unknown");
                return;
            }
            await PublishAsync((string)target["friendly_name"], target["state"] ?? new JObject());
        }

        /// <summary>
        /// Properties of the exposes (and of the features of light, switch, ... exposes) with the
        /// settable access bit.
        /// </summary>
        private static HashSet<string> WritableProperties(JToken exposes)
        {
            var set = new HashSet<string>();
            foreach (var e in exposes?.Children<JObject>() ?? Enumerable.Empty<JObject>())
            {
                if (e["property"] != null)
                {
                    if (((int?)e["access"] & 2) != 0) set.Add((string)e["property"]);
                }
                else
                {
                    set.UnionWith(WritableProperties(e["features"]));
                }
            }
            return set;
        }

        #endregion Device commands

        #region Publishing

        private JObject FindDevice(string id)
        {
            return _devices.FirstOrDefault(d => (string)d["friendly_name"] == id || (string)d["ieee_address"] == id);
        }

        private JObject FindGroup(string id)
        {
            return _groups.FirstOrDefault(g => (string)g["friendly_name"] == id || (string)g["id"] == id);
        }

        private Task PublishInfoAsync()
        {
            JObject info;
            lock (_lock)
            {
                info = (JObject)_info.DeepClone();
                info["log_level"] = info.SelectToken("config.advanced.log_level") ?? "info";
                info["permit_join"] = _permitJoin;
                info["permit_join_timeout"] = _permitJoin ? (int)Math.Max(0, (_permitJoinEnd - DateTime.UtcNow).TotalSeconds) : 0;
                // This is fixed at false for the same reason as in the options response, unlike
                // zigbee2mqtt, which sets it after an option that needs a restart.
                info["restart_required"] = false;
            }
            return PublishAsync("bridge/info", info, true);
        }

        /// <summary>
        /// The device and group lists as the bridge publishes them, without the simulation's own
        /// fields (state, available).
        /// </summary>
        private async Task PublishListsAsync()
        {
            JArray devices, groups;
            lock (_lock)
            {
                devices = new JArray(_devices.Select(d => Strip(d, "state", "available")));
                groups = new JArray(_groups.Select(g => Strip(g, "state")));
            }
            await PublishAsync("bridge/devices", devices, true);
            await PublishAsync("bridge/groups", groups, true);
        }

        private static JObject Strip(JObject obj, params string[] names)
        {
            var copy = (JObject)obj.DeepClone();
            foreach (var n in names) copy.Remove(n);
            return copy;
        }

        private Task PublishAvailabilityAsync(JObject dev)
        {
            bool available = dev.Value<bool?>("available") ?? true;
            return PublishAsync(dev["friendly_name"] + "/availability", new JObject { ["state"] = available ? "online" : "offline" }, true);
        }

        /// <summary>
        /// Bridge logging at or above the configured log level.
        /// </summary>
        private Task LogAsync(string level, string message)
        {
            string configured;
            lock (_lock) configured = (string)_info.SelectToken("config.advanced.log_level") ?? "info";
            if (Array.IndexOf(LogLevels, level) < Array.IndexOf(LogLevels, configured)) return Task.CompletedTask;
            return PublishAsync("bridge/logging", new JObject { ["level"] = level, ["message"] = message });
        }

        private Task PublishAsync(string subTopic, JToken payload, bool retain = false)
        {
            return PublishAsync(subTopic, payload.ToString(Formatting.None), retain);
        }

        private Task PublishAsync(string subTopic, string payload, bool retain)
        {
            return _client.PublishAsync(new MqttApplicationMessageBuilder()
                .WithTopic(_baseTopic + "/" + subTopic)
                .WithPayload(payload)
                .WithRetainFlag(retain)
                .Build());
        }

        #endregion Publishing
    }
}
