/*
 * Starts the plugin once for all tests of the "plugin" collection and stops it in Dispose. The
 * constructor picks a free port and writes it into the host's INI before Controller.Init reads it.
 * It then waits until the broker runs and the bridge client is connected, starts the bridge with
 * devices.json and waits until the devices and group are mapped. Only after that does the spy
 * connect, so Published starts after start-up traffic. Controller comes from GetInstance, so all
 * tests share one controller and its state.
 */
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using HomeSeer.PluginSdk;
using MQTTnet;
using Xunit;
using Zigbee2MqttBridge;

namespace HSPI_ZigbeePlus.Tests
{
    /// <summary>
    /// The plugin as its start makes it (Controller.Init with the host's INI values): its own MQTT
    /// broker on a free port of 127.0.0.1, its bridge client, and the bridge stand-in with the
    /// simulated devices of devices.json on that broker. A spy client records what is published.
    /// </summary>
    public class PluginFixture : IDisposable
    {
        public readonly FakeHs Host;
        internal readonly Controller Controller = Controller.GetInstance();
        public readonly Bridge Bridge;
        public readonly int Port;
        /// <summary>
        /// Filled by the spy's handler on an MQTT client thread while tests read and clear it,
        /// hence a concurrent queue.
        /// </summary>
        public readonly ConcurrentQueue<(string Topic, string Payload)> Published = new ConcurrentQueue<(string, string)>();
        private readonly IMqttClient _spy;

        public PluginFixture()
        {
            // Binding to port 0 lets the OS choose a free port; the listener is stopped at once so
            // the broker can bind that port.
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            Port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();

            Host = FakeHs.Create(out IHsController hs);
            Host.Ini["ZigbeePlus.ini|MQTT_BROKER|port"] = Port.ToString();
            Host.Ini["ZigbeePlus.ini|ZIGBEE2MQTT|external"] = "True";
            Controller.HS = hs;
            // Init is expected to return an empty string when start-up succeeds.
            Assert.Equal("", Controller.Init());
            WaitFor(() => Controller.MqttBroker?.IsRunning == true && Controller.Zigbee2MqttClient?.IsConnected == true);

            // A short join step delay keeps the simulated join in the inclusion test brief.
            Bridge = new Bridge(Path.Combine(AppContext.BaseDirectory, "devices.json"), "127.0.0.1", Port) { JoinStepDelay = TimeSpan.FromMilliseconds(50) };
            Bridge.StartAsync().Wait();
            // Three device mappings and one group are the counts devices.json is expected to
            // yield.
            WaitFor(() => Controller.DeviceMappings.Count == 3 && Controller.GroupMappings.Count == 1 && Controller.Zigbee2MqttClient.IsBridgeOnline);

            _spy = new MqttClientFactory().CreateMqttClient();
            _spy.ApplicationMessageReceivedAsync += e =>
            {
                Published.Enqueue((e.ApplicationMessage.Topic, e.ApplicationMessage.ConvertPayloadToString()));
                return System.Threading.Tasks.Task.CompletedTask;
            };
            _spy.ConnectAsync(new MqttClientOptionsBuilder().WithTcpServer("127.0.0.1", Port).Build()).Wait();
            _spy.SubscribeAsync("zigbee2mqtt/#").Wait();
        }

        /// <summary>
        /// The condition is checked first, so a true condition returns at once; otherwise it polls
        /// every 50 ms and fails the test with "timed out" after timeoutMs, 15 seconds by default.
        /// </summary>
        public static void WaitFor(Func<bool> condition, int timeoutMs = 15000)
        {
            var end = DateTime.UtcNow.AddMilliseconds(timeoutMs);
            while (!condition())
            {
                Assert.True(DateTime.UtcNow < end, "timed out");
                Thread.Sleep(50);
            }
        }

        /// <summary>The last payload published on the topic since Published was last cleared.</summary>
        public string WaitForMessage(string topic)
        {
            string payload = null;
            // LastOrDefault yields a default tuple with a null payload when no message matches, so
            // null means keep waiting; an empty payload counts as received.
            WaitFor(() => (payload = Published.LastOrDefault(m => m.Topic == topic).Payload) != null);
            return payload;
        }

        public void Dispose()
        {
            // The controller goes last, since it runs the broker that the spy and the bridge are
            // connected to.
            _spy.Dispose();
            Bridge.StopAsync().Wait();
            Bridge.Dispose();
            Controller.Shutdown();
        }
    }

    /// <summary>
    /// xUnit creates one PluginFixture for every class marked [Collection("plugin")] and runs those
    /// classes one after another rather than in parallel.
    /// </summary>
    [CollectionDefinition("plugin")]
    public class PluginCollection : ICollectionFixture<PluginFixture>
    {
    }
}
