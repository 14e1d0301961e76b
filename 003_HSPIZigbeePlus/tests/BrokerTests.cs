using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using MqttBroker;
using MQTTnet;
using Xunit;

namespace HSPI_ZigbeePlus.Tests
{
    public class BrokerTests
    {
        [Fact]
        public async Task Broker_RefusesWrongPasswordAndKeepsRetainedMessagesAcrossRestart()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + "/RetainedMessages.json");
            MqttClientOptions Options(string password) => new MqttClientOptionsBuilder().WithTcpServer("127.0.0.1", port).WithCredentials("zb", password).Build();
            var factory = new MqttClientFactory();

            var broker = new SimpleMqttBroker(port, file, "zb", "secret");
            broker.Start();
            using (var bad = factory.CreateMqttClient())
            {
                var result = await bad.ConnectAsync(Options("wrong"));
                Assert.Equal(MqttClientConnectResultCode.BadUserNameOrPassword, result.ResultCode);
            }
            using (var publisher = factory.CreateMqttClient())
            {
                await publisher.ConnectAsync(Options("secret"));
                await publisher.PublishStringAsync("zigbee2mqtt/bridge/state", "online", retain: true);
                await publisher.DisconnectAsync();
            }
            PluginFixture.WaitFor(() => File.Exists(file) && File.ReadAllText(file).Contains("zigbee2mqtt/bridge/state"));
            broker.Stop();
            Assert.False(broker.IsRunning);

            broker = new SimpleMqttBroker(port, file, "zb", "secret");
            broker.Start();
            try
            {
                var received = new TaskCompletionSource<string>();
                using var subscriber = factory.CreateMqttClient();
                subscriber.ApplicationMessageReceivedAsync += e => { received.TrySetResult(e.ApplicationMessage.ConvertPayloadToString()); return Task.CompletedTask; };
                await subscriber.ConnectAsync(Options("secret"));
                await subscriber.SubscribeAsync("zigbee2mqtt/bridge/state");
                Assert.Equal("online", await received.Task.WaitAsync(TimeSpan.FromSeconds(10)));
            }
            finally
            {
                broker.Stop();
            }
        }
    }
}
