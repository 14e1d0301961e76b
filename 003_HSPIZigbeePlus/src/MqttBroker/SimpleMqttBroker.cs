using System;
using System.Buffers;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using MQTTnet;
using MQTTnet.Diagnostics.Logger;
using MQTTnet.Protocol;
using MQTTnet.Server;
using Newtonsoft.Json;

namespace MqttBroker
{
    /// <summary>
    /// The plugin's built-in MQTT broker: one TCP endpoint on the given port, an optional user name
    /// and password that every client must give, and the retained messages kept in a JSON file so
    /// they survive a restart.
    /// </summary>
    public class SimpleMqttBroker
    {
        private readonly int _port;
        private readonly string _storageFile;
        private readonly string _username;
        private readonly string _password;
        private readonly object _fileLock = new object();
        private MqttServer _server;

        /// <summary>
        /// The broker's own log; the controller attaches to LogMessagePublished when the broker log
        /// is enabled.
        /// </summary>
        public MqttNetEventLogger Logger { get; } = new MqttNetEventLogger("MqttBroker");

        public bool IsRunning => _server?.IsStarted ?? false;

        public SimpleMqttBroker(int port, string storageFile, string username, string password)
        {
            _port = port;
            _storageFile = storageFile;
            _username = username;
            _password = password;
        }

        public void Start()
        {
            var factory = new MqttServerFactory(Logger);
            var options = factory.CreateServerOptionsBuilder()
                .WithDefaultEndpoint()
                .WithDefaultEndpointPort(_port)
                .Build();

            _server = factory.CreateMqttServer(options, Logger);
            _server.ValidatingConnectionAsync += OnValidatingConnection;
            _server.LoadingRetainedMessageAsync += OnLoadingRetainedMessages;
            _server.RetainedMessageChangedAsync += OnRetainedMessageChanged;
            _server.RetainedMessagesClearedAsync += e => { SaveRetainedMessages(new List<MqttApplicationMessage>()); return Task.CompletedTask; };
            _server.StartAsync().GetAwaiter().GetResult();
        }

        public void Stop()
        {
            if (_server != null)
            {
                _server.StopAsync(new MqttServerStopOptions()).GetAwaiter().GetResult();
                _server.Dispose();
                _server = null;
            }
        }

        /// <summary>
        /// Without a configured user name every client is let in; with one, user name and password
        /// must both match.
        /// </summary>
        private Task OnValidatingConnection(ValidatingConnectionEventArgs e)
        {
            if (!string.IsNullOrEmpty(_username) && (e.UserName != _username || (e.Password ?? "") != (_password ?? "")))
            {
                e.ReasonCode = MqttConnectReasonCode.BadUserNameOrPassword;
            }
            return Task.CompletedTask;
        }

        private Task OnLoadingRetainedMessages(LoadingRetainedMessagesEventArgs e)
        {
            try
            {
                if (File.Exists(_storageFile))
                {
                    List<StoredMessage> stored;
                    lock (_fileLock)
                    {
                        stored = JsonConvert.DeserializeObject<List<StoredMessage>>(File.ReadAllText(_storageFile));
                    }
                    e.LoadedRetainedMessages = (stored ?? new List<StoredMessage>()).Select(m => new MqttApplicationMessageBuilder()
                        .WithTopic(m.Topic)
                        .WithPayload(Convert.FromBase64String(m.Payload ?? ""))
                        .WithQualityOfServiceLevel(m.QualityOfServiceLevel)
                        .WithRetainFlag()
                        .Build()).ToList();
                }
            }
            catch (Exception ex)
            {
                Logger.Publish(MqttNetLogLevel.Error, "SimpleMqttBroker", "Cannot load retained messages from " + _storageFile, null, ex);
            }
            return Task.CompletedTask;
        }

        private Task OnRetainedMessageChanged(RetainedMessageChangedEventArgs e)
        {
            SaveRetainedMessages(e.StoredRetainedMessages);
            return Task.CompletedTask;
        }

        private void SaveRetainedMessages(List<MqttApplicationMessage> messages)
        {
            try
            {
                var stored = messages.Select(m => new StoredMessage
                {
                    Topic = m.Topic,
                    Payload = Convert.ToBase64String(m.Payload.ToArray()),
                    QualityOfServiceLevel = m.QualityOfServiceLevel
                }).ToList();

                lock (_fileLock)
                {
                    string dir = Path.GetDirectoryName(_storageFile);
                    if (!string.IsNullOrEmpty(dir))
                    {
                        Directory.CreateDirectory(dir);
                    }
                    File.WriteAllText(_storageFile, JsonConvert.SerializeObject(stored, Formatting.Indented));
                }
            }
            catch (Exception ex)
            {
                Logger.Publish(MqttNetLogLevel.Error, "SimpleMqttBroker", "Cannot save retained messages to " + _storageFile, null, ex);
            }
        }

        private class StoredMessage
        {
            public string Topic { get; set; }
            public string Payload { get; set; }
            public MqttQualityOfServiceLevel QualityOfServiceLevel { get; set; }
        }
    }
}
