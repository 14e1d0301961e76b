// Stand-in for MQTTnet.Extensions.ManagedClient's options and options builder (MQTTnet 5 dropped the managed client).
using System;
using MQTTnet;

namespace MQTTnet.Extensions.ManagedClient
{
    /// <summary>
    /// This stub holds only two options. The library's options also cap pending messages and set
    /// storage.
    /// </summary>
    public class ManagedMqttClientOptions
    {
        public MqttClientOptions ClientOptions { get; set; }
        public TimeSpan AutoReconnectDelay { get; set; } = TimeSpan.FromSeconds(5);
    }

    public class ManagedMqttClientOptionsBuilder
    {
        private readonly ManagedMqttClientOptions _options = new ManagedMqttClientOptions();

        public ManagedMqttClientOptionsBuilder WithAutoReconnectDelay(TimeSpan delay)
        {
            _options.AutoReconnectDelay = delay;
            return this;
        }

        public ManagedMqttClientOptionsBuilder WithClientOptions(MqttClientOptions options)
        {
            _options.ClientOptions = options;
            return this;
        }

        public ManagedMqttClientOptions Build()
        {
            if (_options.ClientOptions == null) throw new InvalidOperationException("The client options are not set.");
            return _options;
        }
    }
}
