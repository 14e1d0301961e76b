using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using MQTTnet.Server;
using Zigbee2MqttNet.Events;

namespace Zigbee2MqttNet.Tests
{
    /// <summary>
    /// A broker on 127.0.0.1 (free port), the bridge stand-in with devices.json, and a started client
    /// whose events are all recorded from the first message on.
    /// </summary>
    public sealed class BridgeRig : IDisposable
    {
        /// <summary>
        /// Written from client callbacks and read by tests, always under its own lock. Nothing is
        /// ever removed, so WaitFor also finds events recorded before it was called.
        /// </summary>
        private readonly List<EventArgs> _events = new List<EventArgs>();
        public MqttServer Broker { get; private set; }
        public Zigbee2MqttBridge.Bridge Bridge { get; private set; }
        public Zigbee2MqttClient Client { get; private set; }

        public static async Task<BridgeRig> StartAsync()
        {
            var rig = new BridgeRig();
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            rig.Broker = await Zigbee2MqttBridge.Bridge.StartBrokerAsync(port);
            rig.Bridge = new Zigbee2MqttBridge.Bridge(Path.Combine(AppContext.BaseDirectory, "devices.json"), "127.0.0.1", port)
            {
                JoinStepDelay = TimeSpan.FromMilliseconds(50)
            };
            await rig.Bridge.StartAsync();
            rig.Client = new Zigbee2MqttClient("127.0.0.1", port);
            var c = rig.Client;
            // All handlers are attached before Start, so the very first messages are recorded.
            c.ServerLoggingEvent += (s, e) => rig.Record(e);
            c.DeviceUpdateEvent += (s, e) => rig.Record(e);
            c.DeviceEventEvent += (s, e) => rig.Record(e);
            c.DeviceAvailabilityEvent += (s, e) => rig.Record(e);
            c.DeviceDefinitionListEvent += (s, e) => rig.Record(e);
            c.GroupDefinitionListEvent += (s, e) => rig.Record(e);
            c.BridgeStateEvent += (s, e) => rig.Record(e);
            c.SceneRecallEvent += (s, e) => rig.Record(e);
            c.Start();
            // A match of e => true accepts any list event of that type.
            await rig.WaitFor<GroupDefinitionListEventArgs>(e => true);
            await rig.WaitFor<DeviceDefinitionListEventArgs>(e => true);
            await WaitUntil(() => c.BridgeInfo != null && c.IsBridgeOnline);
            return rig;
        }

        private void Record(EventArgs e)
        {
            lock (_events) _events.Add(e);
        }

        /// <summary>
        /// The first recorded event of the type that matches, waiting up to 10 s for it.
        /// </summary>
        public async Task<T> WaitFor<T>(Func<T, bool> match) where T : EventArgs
        {
            // 200 tries at 50 ms each gives the 10 s limit. The lock is released during each delay
            // so recording can go on.
            for (int i = 0; i < 200; i++)
            {
                lock (_events)
                {
                    // Returns the earliest matching event, in the order recorded.
                    var found = _events.OfType<T>().FirstOrDefault(match);
                    if (found != null) return found;
                }
                await Task.Delay(50);
            }
            throw new Xunit.Sdk.XunitException($"No {typeof(T).Name} as expected within 10 s");
        }

        public List<T> Recorded<T>() where T : EventArgs
        {
            // Returns a copy, so the caller can iterate it without holding the lock.
            lock (_events) return _events.OfType<T>().ToList();
        }

        public static async Task WaitUntil(Func<bool> condition)
        {
            // Same 10 s budget as WaitFor. The condition is checked once more afterwards and
            // asserted, so a timeout fails the test.
            for (int i = 0; i < 200 && !condition(); i++) await Task.Delay(50);
            Xunit.Assert.True(condition(), "condition not met within 10 s");
        }

        public void Dispose()
        {
            // The null checks let Dispose run on a rig whose parts were not all created.
            Client?.Stop();
            Bridge?.Dispose();
            Broker?.Dispose();
        }
    }
}
