/*
 * Wraps a managed MQTT connection to a Zigbee2MQTT bridge. Start builds the client, subscribes to
 * everything under the base topic and connects; Stop tears the client down so that Start can run
 * again. Every incoming message goes through ParseApplicationMessage, which picks a branch by
 * topic, caches bridge info, state, devices and groups in properties, and raises the matching
 * event. Device commands are published without waiting for a reply. Bridge requests get a
 * transaction id, are registered in _pendingRequests, and block the caller until the handler
 * matches the reply or the timeout passes. Publishing needs Start to have run first.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading.Tasks;
using MQTTnet;
using MQTTnet.Extensions.ManagedClient;
using MQTTnet.Packets;
using Zigbee2MqttNet.Events;
using Zigbee2MqttNet.Models;
using Newtonsoft.Json;
using Zigbee2MqttNet.Models.Devices;

namespace Zigbee2MqttNet
{
    public class Zigbee2MqttClient
    {
        #region Attributes

        /// <summary>
        /// Connection settings from the constructor, read by Start; _baseTopic prefixes every topic
        /// this client subscribes to, publishes to or matches.
        /// </summary>
        private string _ipAddress, _username, _password, _clientId, _baseTopic;
        private int _port;
        /// <summary>
        /// Null until Start and again after Stop, which is why IsConnected checks it for null.
        /// </summary>
        private IManagedMqttClient _mqttClient; 
        /// <summary>
        /// Keyed by transaction id; requesting threads add and remove entries while the MQTT
        /// receive thread looks them up to deliver replies.
        /// </summary>
        private ConcurrentDictionary<string, PendingRequest> _pendingRequests;
        /// <summary>
        /// Raised only under the lock on _pendingRequests and set back to 0 by Stop, so ids start
        /// again at hs-1.
        /// </summary>
        private UInt64 _transactionCnt;

        #endregion Attributes

        #region Properties

        /// <summary>
        /// These four are each replaced as a whole when their bridge topic arrives, and stay null
        /// until then.
        /// </summary>
        public BridgeInfo BridgeInfo { get; private set; }
        public BridgeState BridgeState { get; private set; }
        public List<Device> Devices { get; private set; }
        public List<Group> Groups { get; private set; }

        public bool IsConnected
        {
            get
            {
                return _mqttClient?.IsConnected ?? false;
            }
        }

        public bool IsBridgeOnline
        {
            get
            {
                // A null state, before any bridge/state message, reads as offline.
                return (BridgeState?.State == "online");
            }
        }

        #endregion Properties

        #region Event Handling

        /// <summary>
        /// These events are raised synchronously inside ParseApplicationMessage or Log. An
        /// exception a handler throws while a message is being parsed is caught and logged at Debug
        /// level.
        /// </summary>
        public event EventHandler<ServerLoggingEventArgs> ServerLoggingEvent;
        public event EventHandler<ClientLoggingEventArgs> ClientLoggingEvent;
        public event EventHandler<DeviceUpdateEventArgs> DeviceUpdateEvent;
        public event EventHandler<DeviceEventEventArgs> DeviceEventEvent;
        public event EventHandler<DeviceAvailabilityEventArgs> DeviceAvailabilityEvent;
        public event EventHandler<DeviceDefinitionListEventArgs> DeviceDefinitionListEvent;
        public event EventHandler<GroupDefinitionListEventArgs> GroupDefinitionListEvent;
        public event EventHandler<BridgeStateEventArgs> BridgeStateEvent;
        public event EventHandler<SceneRecallEventArgs> SceneRecallEvent;

        #endregion Event Handling

        #region Constructor

        /// <summary>
        /// Only stores the settings; nothing connects until Start.
        /// </summary>
        public Zigbee2MqttClient(string ipAddress, int port = 1883, string username = null, string password = null,
            string clientId = "Zigbee2MqttNet", string baseTopic = "zigbee2mqtt")
        {
            _ipAddress = ipAddress;
            _port = port;
            _baseTopic = baseTopic;
            _username = username;
            _password = password;
            _clientId = clientId;
            _pendingRequests = new ConcurrentDictionary<string, PendingRequest>();
            _transactionCnt = 0;
        }

        #endregion Constructor

        #region Methods

        /// <summary>
        /// Start the client
        /// </summary>
        public void Start()
        {
            // Start managed MQTT client
            var mqttClientOptions = new MqttClientOptionsBuilder()
                .WithClientId(_clientId)
                .WithTcpServer(_ipAddress, _port);
            // Credentials are sent only when both user name and password are non-empty; either one
            // alone is dropped.
            if (!String.IsNullOrEmpty(_username) && !String.IsNullOrEmpty(_password))
            {
                mqttClientOptions = mqttClientOptions.WithCredentials(_username, _password);
            }
            // The managed client reconnects on its own after a lost or failed connection, waiting
            // 60 seconds before each attempt.
            var managedOptions = new ManagedMqttClientOptionsBuilder()
                .WithAutoReconnectDelay(TimeSpan.FromSeconds(60))
                .WithClientOptions(mqttClientOptions.Build())
                .Build();
            _mqttClient = new MqttClientFactory().CreateManagedMqttClient();

            // Setup handlers
            _mqttClient.ConnectedAsync += ConnectedHandler;
            _mqttClient.DisconnectedAsync += DisconnectedHandler;
            _mqttClient.ConnectingFailedAsync += ConnectingFailedHandler;
            _mqttClient.ConnectionStateChangedAsync += ConnectionStateChangedHandler;
            _mqttClient.ApplicationMessageReceivedAsync += ApplicationMessageReceivedHandler;

            // Subscribe to Zigbee2Mqtt topics
            List<MqttTopicFilter> topicFilters = new List<MqttTopicFilter>()
            {
                new MqttTopicFilterBuilder()
                    .WithTopic(_baseTopic + "/#")
                    .Build(),
            };
            // The wildcard "/#" covers every subtopic of the base topic. The managed client keeps
            // the subscription and applies it once connected, so it can be made before StartAsync.
            // Task.Run with GetResult makes Start block until each call returns.
            Task.Run(async () => await _mqttClient.SubscribeAsync(topicFilters)).GetAwaiter().GetResult();

            // Start connection
            Task.Run(async () => await _mqttClient.StartAsync(managedOptions)).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Stop the client
        /// </summary>
        public void Stop()
        {
            // Clearing drops the entries but does not set their events, so a caller still waiting
            // in SendRequestAndWaitForResponse only returns when its timeout ends with a
            // TimeoutException.
            _pendingRequests.Clear();
            _transactionCnt = 0;
            if (_mqttClient != null)
            {
                // After disposal the field is nulled, so IsConnected reads false and a later Start
                // builds a fresh client.
                Task.Run(async () => await _mqttClient.StopAsync()).GetAwaiter().GetResult();
                _mqttClient.Dispose();
                _mqttClient = null;
            }
        }

        /// <summary>
        /// Sends permit_join and blocks for the reply. With allow false it sends time 0. With allow
        /// true and timeInSec above 0 it sends that time; as the first request of a fresh client,
        /// PermitJoin(true, 120) sends {"time":120,"transaction":"hs-1"}. With allow true and the
        /// default -1, or 0, it sends no time, which leaves the duration to the bridge.
        /// </summary>
        public void PermitJoin(bool allow, int timeInSec = -1)
        {
            Dictionary<string, object> data = new Dictionary<string, object>();
            if (!allow)
            {
                data.Add("time", 0);
            }
            else if (timeInSec > 0)
            {
                data.Add("time", timeInSec);
            }
            // The reply data is discarded; a failed or missing reply surfaces as
            // RequestFailedException or TimeoutException.
            SendRequestAndWaitForResponse("permit_join", data, 30000);
        }

        public void RestartZigbee2Mqtt()
        {
            SendRequestAndWaitForResponse("restart", null, 30000);
        }

        /// <summary>
        /// Sends all three flags every time, with force and block defaulting to false, and throws
        /// like the other bridge requests on failure or timeout.
        /// </summary>
        public void RemoveDevice(string deviceId, bool force=false, bool block=false)
        {
            Dictionary<string, object> data = new Dictionary<string, object>
            {
                { "id", deviceId },
                { "force", force },
                { "block", block }
            };
            SendRequestAndWaitForResponse("device/remove", data, 30000);
        }

        public void RenameDevice(string from, string to)
        {
            // Renaming to the same name, or to a null or empty name, returns without a request or
            // an exception.
            if (from == to) return;
            if (String.IsNullOrEmpty(to)) return;

            Dictionary<string, object> data = new Dictionary<string, object>
            {
                { "from", from },
                { "to", to }
            };
            SendRequestAndWaitForResponse("device/rename", data, 30000);
        }

        public void SetLogLevel(ELogLevel level)
        {
            // The level sits under options.advanced.log_level and is written by Json.NET's default
            // handling of ELogLevel.
            Dictionary<string, object> data = new Dictionary<string, object>
            {
                { "options", new Dictionary<string, object>
                    {
                        { "advanced", new Dictionary<string, object> {
                            { "log_level", level }
                        } }
                    } }
            };
            SendRequestAndWaitForResponse("options", data, 30000);
        }

        /// <summary>
        /// Send a command to a device
        /// </summary>
        public void SendDeviceCommand(string friendlyName, Dictionary<string, object> data = null)
        {
            // Fire-and-forget: the command is queued with no transaction id and no wait for a
            // reply. Null data becomes an empty dictionary, so the payload is "{}".
            string topic = _baseTopic + "/" + friendlyName + "/set";
            if (data == null)
            {
                data = new Dictionary<string, object>();
            }
            PublishMessage(topic, Newtonsoft.Json.JsonConvert.SerializeObject(data));
        }

        /// <summary>
        /// Poll a device
        /// </summary>
        public void PollDevice(string friendlyName, Dictionary<string, string> data = null)
        {
            // Mirrors SendDeviceCommand on the /get subtopic with string values; any answer comes
            // back through the normal message handling, not to this call.
            string topic = _baseTopic + "/" + friendlyName + "/get";
            if (data == null)
            {
                data = new Dictionary<string, string>();
            }
            PublishMessage(topic, Newtonsoft.Json.JsonConvert.SerializeObject(data));
        }

        /// <summary>
        /// Handle connection changed to MQTT server
        /// </summary>
        private Task ConnectionStateChangedHandler(EventArgs arg)
        {
            Log(ELogLevel.Info, "MQTT client connection state changed");
            return Task.CompletedTask;
        }

        /// <summary>
        /// Handle connection failure to MQTT server
        /// </summary>
        private Task ConnectingFailedHandler(ConnectingFailedEventArgs arg)
        {
            // Exception can be null, in which case the message ends after the colon.
            Log(ELogLevel.Error, "MQTT client connection failed: " + arg.Exception?.Message);
            return Task.CompletedTask;
        }

        /// <summary>
        /// Handle disconnection from MQTT server
        /// </summary>
        private Task DisconnectedHandler(MqttClientDisconnectedEventArgs arg)
        {
            Log(ELogLevel.Info, "MQTT client disconnected: " + arg.ReasonString);
            return Task.CompletedTask;
        }

        /// <summary>
        /// handle when the MQTT client has connected
        /// </summary>
        private Task ConnectedHandler(MqttClientConnectedEventArgs arg)
        {
            Log(ELogLevel.Info, "MQTT client connected");
            return Task.CompletedTask;
        }

        /// <summary>
        /// Handle new MQTT messages
        /// </summary>
        private Task ApplicationMessageReceivedHandler(MqttApplicationMessageReceivedEventArgs arg)
        {
            // Any exception from parsing, or from an event handler called during parsing, is
            // logged at Debug level and the message is dropped, so receiving carries on.
            try
            {
                ParseApplicationMessage(arg.ApplicationMessage);
            }
            catch (Exception e)
            {
                Log(ELogLevel.Debug, "Error while parsing message: " + e.Message);
            }
            return Task.CompletedTask;
        }

        private void ParseApplicationMessage(MqttApplicationMessage msg)
        {
            // A null message or an empty topic is ignored before the payload is read.
            if (String.IsNullOrEmpty(msg?.Topic)) return;
            string payload = msg.ConvertPayloadToString();
            // Every payload is logged at Debug level, including the full device and group lists.
            Log(ELogLevel.Debug, "Received, topic=" + msg.Topic + ", payload=" + payload);

            // request/response
            if (msg.Topic.StartsWith(_baseTopic + "/bridge/response/"))
            {
                // Only this branch handles responses: an unknown transaction id ends here with
                // nothing else done, because the later branches are else-ifs.
                RequestResponse res = JsonConvert.DeserializeObject<RequestResponse>(payload);
                if (_pendingRequests.ContainsKey(res.Transaction))
                {
                    _pendingRequests[res.Transaction].SetResponseReceived(res);
                    return;
                }
            }

            // requests
            else if (msg.Topic.StartsWith(_baseTopic + "/bridge/request/"))
            {
            }

            // Bridge info
            else if (msg.Topic == _baseTopic + "/bridge/info")
            {
                // The settings add BridgeConfigJsonConverter for the nested config; no event is
                // raised for bridge info.
                BridgeInfo = JsonConvert.DeserializeObject<BridgeInfo>(payload, new JsonSerializerSettings() { 
                    Converters = { new BridgeConfigJsonConverter() }, 
                });
            }

            // Bridge state
            else if (msg.Topic == _baseTopic + "/bridge/state")
            {
                // The state can come as plain text, such as "online", or as JSON, such as
                // {"state":"online"}; either way BridgeStateEvent reports the same string.
                if (payload == "online" || payload == "offline")
                {
                    BridgeState = new BridgeState() { State = payload };
                }
                else
                {
                    BridgeState = JsonConvert.DeserializeObject<BridgeState>(payload);
                }
                BridgeStateEvent?.Invoke(this, new BridgeStateEventArgs() { State = BridgeState.State });
            }

            // Bridge logging
            else if (msg.Topic == _baseTopic + "/bridge/logging")
            {
                BridgeLogging logEntry = JsonConvert.DeserializeObject<BridgeLogging>(payload);
                ServerLoggingEvent?.Invoke(this, new ServerLoggingEventArgs() { LogEntry = logEntry });
            }

            // Device list
            else if (msg.Topic == _baseTopic + "/bridge/devices")
            {
                // The list is replaced, not merged, and the event hands out the same list object
                // the property now holds.
                Devices = JsonConvert.DeserializeObject<List<Device>>(payload, new JsonSerializerSettings() {
                    Converters = { new Models.Devices.Exposes.ExposeJsonConverter() }
                });
                DeviceDefinitionListEvent?.Invoke(this, new DeviceDefinitionListEventArgs() { Devices = Devices });
            }

            // Group list
            else if (msg.Topic == _baseTopic + "/bridge/groups")
            {
                // Groups need no extra converter, as Group holds no ExposeBase lists.
                Groups = JsonConvert.DeserializeObject<List<Group>>(payload, new JsonSerializerSettings() { });
                GroupDefinitionListEvent?.Invoke(this, new GroupDefinitionListEventArgs() { Groups = Groups });
            }

            // Device events
            else if (msg.Topic == _baseTopic + "/bridge/event")
            {
                // Event data can carry a device definition with exposes, hence the
                // ExposeJsonConverter.
                BridgeEvent deviceEvent = JsonConvert.DeserializeObject<BridgeEvent>(payload, new JsonSerializerSettings()
                {
                    Converters = { new Models.Devices.Exposes.ExposeJsonConverter() }
                });
                DeviceEventEvent?.Invoke(this, new DeviceEventEventArgs() { Event = deviceEvent });
            }

            // Device definition updates
            else if (msg.Topic == _baseTopic + "/bridge/definitions")
            {
            }

            // Extensions
            else if (msg.Topic == _baseTopic + "/bridge/extensions")
            {
            }

            // Converters
            else if (msg.Topic == _baseTopic + "/bridge/converters")
            {
            }

            // Device availability
            else if (msg.Topic.EndsWith("/availability"))
            {
                // Availability is checked before the /get and /set suffixes. The name is
                // everything between the first slash and "/availability":
                // "zigbee2mqtt/kitchen/lamp/availability" gives start 12 and name "kitchen/lamp".
                // This holds only while the base topic has no slash of its own.
                int start = msg.Topic.IndexOf("/") + 1;
                DeviceAvailabilityEventArgs availabilityArgs = new DeviceAvailabilityEventArgs();
                availabilityArgs.DeviceFriendlyName = msg.Topic.Substring(start, msg.Topic.IndexOf("/availability", start) - start);
                if (payload == "online" || payload == "offline")
                {
                    availabilityArgs.State = payload;
                }
                else
                {
                    // A JSON payload must have a "state" key; without it the lookup throws, and
                    // the handler's catch drops the message.
                    Dictionary<string, string> values = JsonConvert.DeserializeObject<Dictionary<string,string>>(payload);
                    availabilityArgs.State = values["state"];
                }
                DeviceAvailabilityEvent?.Invoke(this, availabilityArgs);
            }

            // Device command
            else if (msg.Topic.EndsWith("/get"))
            {
            }

            // Device request
            else if (msg.Topic.EndsWith("/set"))
            {
                // The wildcard subscription also delivers /set messages, including commands this
                // client publishes itself; only those carrying scene_recall raise an event.
                if (!String.IsNullOrEmpty(payload))
                {
                    Dictionary<string, object> obj = JsonConvert.DeserializeObject<Dictionary<string, object>>(payload);
                    if (obj != null && obj.ContainsKey("scene_recall"))
                    {
                        SceneRecallEventArgs sceneRecallArgs = new SceneRecallEventArgs();
                        int start = msg.Topic.IndexOf("/") + 1;
                        // For example, "zigbee2mqtt/lamp/set" gives start 12 and FriendlyName
                        // "lamp".
                        sceneRecallArgs.FriendlyName = msg.Topic.Substring(start, msg.Topic.IndexOf("/set", start) - start);
                        // Json.NET reads a JSON integer into the object map as a long, which
                        // Convert.ToInt32 narrows; a value that does not convert throws and the
                        // message is dropped.
                        sceneRecallArgs.SceneId = Convert.ToInt32(obj["scene_recall"]);
                        SceneRecallEvent?.Invoke(this, sceneRecallArgs);
                    }
                }
            }

            // Device update
            else
            {
                // Reached by every topic that no earlier branch matched; the empty branches above
                // keep bridge requests, definitions, extensions, converters and /get messages out
                // of here.
                if (!String.IsNullOrEmpty(payload))
                {
                    DeviceUpdateEventArgs updateArgs = new DeviceUpdateEventArgs();
                    // The name is everything after the first slash, so "zigbee2mqtt/lamp" gives
                    // "lamp"; a payload that is not a JSON object throws and the message is
                    // dropped.
                    updateArgs.DeviceFriendlyName = msg.Topic.Substring(msg.Topic.IndexOf("/") + 1);
                    updateArgs.Values = JsonConvert.DeserializeObject<Dictionary<string, object>>(payload);
                    DeviceUpdateEvent?.Invoke(this, updateArgs);
                }
            }
        }

        private void PublishMessage(string topic, string payload)
        {
            Log(ELogLevel.Debug, "Sending, topic=" + topic + ", payload=" + payload);
            var applicationMessage = new MqttApplicationMessageBuilder()
                .WithTopic(topic)
                .WithPayload(payload)
                .Build();

            // Needs Start to have run, since _mqttClient is only set there. The message goes into
            // the managed client's queue, so this returns once it is queued, not once it is
            // delivered.
            Task.Run(async () => await _mqttClient.EnqueueAsync(applicationMessage)).GetAwaiter().GetResult();
        }

        /// <summary>
        /// Send a request and wait for the matching response
        /// </summary>
        /// <exception cref="RequestFailedException"></exception>
        /// <exception cref="TimeoutException"></exception>
        private object SendRequestAndWaitForResponse(string requestTopic, Dictionary<string, object> data = null, int timeoutMs = 30000)
        {
            // For example, requestTopic "device/rename" with the default base topic gives
            // "zigbee2mqtt/bridge/request/device/rename".
            string topic = _baseTopic + "/bridge/request/" + requestTopic;
            if (data == null)
            {
                data = new Dictionary<string, object>();
            }

            // create unique transaction id for request
            string requestIdString;
            lock (_pendingRequests)
            {
                // The lock keeps concurrent callers from sharing an id; ids run hs-1, hs-2 and so
                // on.
                requestIdString = $"hs-{++_transactionCnt}";
            }
            // Adds to the caller's dictionary, so data must not already hold a "transaction" key.
            data.Add("transaction", requestIdString);

            // prepare the request and add it to the pending request dictionary
            PendingRequest pendingReq = new PendingRequest(requestIdString);
            // The entry is registered before publishing, so a reply that arrives at once already
            // finds it.
            _pendingRequests.AddOrUpdate(requestIdString, pendingReq, (k, v) => { return pendingReq; });

            // The finally block removes the entry whatever the outcome, so a reply arriving after
            // a timeout finds nothing and is left unhandled in the response branch.
            try
            {
                // publish payload message
                PublishMessage(topic, JsonConvert.SerializeObject(data));

                // wait for response
                if (pendingReq.WaitForResponse(timeoutMs))
                {
                    // Any status other than "ok" throws RequestFailedException carrying the
                    // bridge's error text, which can be null.
                    if (pendingReq.Response?.Status != "ok")
                    {
                        throw new RequestFailedException(pendingReq.Response?.Error);
                    }
                    return pendingReq.Response?.Data;
                }
                else
                {
                    // This resolves to Zigbee2MqttNet.TimeoutException, not
                    // System.TimeoutException, because the enclosing namespace's own type takes
                    // precedence over the System using.
                    throw new TimeoutException($"Request has timed out (transaction id={pendingReq.Id}, timeout={timeoutMs}ms)");
                }
            }
            finally
            {
                // remove pending request
                _pendingRequests.TryRemove(requestIdString, out _);
            }
        }

        /// <summary>
        /// log a message to the log event
        /// </summary>
        private void Log(ELogLevel level, string message)
        {
            // Raised synchronously on whichever thread logs, so a slow ClientLoggingEvent handler
            // slows that caller.
            ClientLoggingEvent?.Invoke(this, new ClientLoggingEventArgs()
            {
                Level = level,
                Message = message
            });
        }

        #endregion Methods
    }
}
