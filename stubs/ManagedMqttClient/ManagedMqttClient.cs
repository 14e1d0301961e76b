// Stand-in for MQTTnet.Extensions.ManagedClient's managed client, handing on to MQTTnet 5's IMqttClient: keeps the connection, queues messages and subscriptions until connected, subscribes again after a reconnect.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using MQTTnet;
using MQTTnet.Packets;

namespace MQTTnet.Extensions.ManagedClient
{
    /// <summary>
    /// The library's interface also has an unsubscribe call and events for processed and skipped
    /// messages; this stub has none of these.
    /// </summary>
    public interface IManagedMqttClient : IDisposable
    {
        bool IsConnected { get; }
        event Func<MqttClientConnectedEventArgs, Task> ConnectedAsync;
        event Func<MqttClientDisconnectedEventArgs, Task> DisconnectedAsync;
        event Func<ConnectingFailedEventArgs, Task> ConnectingFailedAsync;
        event Func<EventArgs, Task> ConnectionStateChangedAsync;
        event Func<MqttApplicationMessageReceivedEventArgs, Task> ApplicationMessageReceivedAsync;
        Task StartAsync(ManagedMqttClientOptions options);
        Task StopAsync();
        Task EnqueueAsync(MqttApplicationMessage applicationMessage);
        Task SubscribeAsync(IEnumerable<MqttTopicFilter> topicFilters);
    }

    public class ConnectingFailedEventArgs : EventArgs
    {
        public ConnectingFailedEventArgs(Exception exception) { Exception = exception; }
        public Exception Exception { get; }
    }

    public static class MqttClientFactoryExtensions
    {
        public static IManagedMqttClient CreateManagedMqttClient(this MqttClientFactory factory)
        {
            return new ManagedMqttClient(factory.CreateMqttClient());
        }
    }

    public class ManagedMqttClient : IManagedMqttClient
    {
        private readonly IMqttClient _client;
        private readonly ConcurrentQueue<MqttApplicationMessage> _messages = new ConcurrentQueue<MqttApplicationMessage>();
        private readonly Dictionary<string, MqttTopicFilter> _subscriptions = new Dictionary<string, MqttTopicFilter>();
        private readonly SemaphoreSlim _wake = new SemaphoreSlim(0);
        private bool _subscriptionsDue;
        private CancellationTokenSource _cts;
        private Task _maintainTask;

        public ManagedMqttClient(IMqttClient client)
        {
            _client = client;
            _client.ConnectedAsync += async e =>
            {
                await InvokeAsync(ConnectedAsync, e);
                await InvokeAsync(ConnectionStateChangedAsync, EventArgs.Empty);
            };
            _client.DisconnectedAsync += async e =>
            {
                _wake.Release();
                if (!e.ClientWasConnected) return;
                await InvokeAsync(DisconnectedAsync, e);
                await InvokeAsync(ConnectionStateChangedAsync, EventArgs.Empty);
            };
            _client.ApplicationMessageReceivedAsync += e => InvokeAsync(ApplicationMessageReceivedAsync, e);
        }

        public bool IsConnected => _client.IsConnected;
        public ManagedMqttClientOptions Options { get; private set; }

        public event Func<MqttClientConnectedEventArgs, Task> ConnectedAsync;
        public event Func<MqttClientDisconnectedEventArgs, Task> DisconnectedAsync;
        public event Func<ConnectingFailedEventArgs, Task> ConnectingFailedAsync;
        public event Func<EventArgs, Task> ConnectionStateChangedAsync;
        public event Func<MqttApplicationMessageReceivedEventArgs, Task> ApplicationMessageReceivedAsync;

        public Task StartAsync(ManagedMqttClientOptions options)
        {
            if (_maintainTask != null) throw new InvalidOperationException("The managed client is already started.");
            Options = options ?? throw new ArgumentNullException(nameof(options));
            _cts = new CancellationTokenSource();
            _maintainTask = Task.Run(() => MaintainConnectionAsync(_cts.Token));
            return Task.CompletedTask;
        }

        public async Task StopAsync()
        {
            if (_maintainTask == null) return;
            _cts.Cancel();
            try { await _maintainTask; } catch (OperationCanceledException) { }
            _maintainTask = null;
            if (_client.IsConnected)
            {
                await _client.DisconnectAsync(new MqttClientDisconnectOptions());
            }
        }

        /// <summary>
        /// This stub queues messages before StartAsync and sets no limit on pending messages. The
        /// library throws until the client is started.
        /// </summary>
        public Task EnqueueAsync(MqttApplicationMessage applicationMessage)
        {
            _messages.Enqueue(applicationMessage ?? throw new ArgumentNullException(nameof(applicationMessage)));
            _wake.Release();
            return Task.CompletedTask;
        }

        public Task SubscribeAsync(IEnumerable<MqttTopicFilter> topicFilters)
        {
            lock (_subscriptions)
            {
                foreach (var f in topicFilters) _subscriptions[f.Topic] = f;
                _subscriptionsDue = true;
            }
            _wake.Release();
            return Task.CompletedTask;
        }

        public void Dispose()
        {
            _cts?.Cancel();
            _client.Dispose();
        }

        /// <summary>
        /// Connects (again after a drop, waiting the reconnect delay after a failed try), sends
        /// the subscriptions after each connect, then sends the queued messages in order.
        /// </summary>
        private async Task MaintainConnectionAsync(CancellationToken ct)
        {
            while (!ct.IsCancellationRequested)
            {
                try
                {
                    if (!_client.IsConnected)
                    {
                        try
                        {
                            await _client.ConnectAsync(Options.ClientOptions, ct);
                            lock (_subscriptions) _subscriptionsDue = true;
                        }
                        catch (Exception e) when (!ct.IsCancellationRequested)
                        {
                            await InvokeAsync(ConnectingFailedAsync, new ConnectingFailedEventArgs(e));
                            await Task.Delay(Options.AutoReconnectDelay, ct);
                            continue;
                        }
                    }

                    List<MqttTopicFilter> filters = null;
                    lock (_subscriptions)
                    {
                        if (_subscriptionsDue && _subscriptions.Count > 0) filters = _subscriptions.Values.ToList();
                        _subscriptionsDue = false;
                    }
                    if (filters != null)
                    {
                        try
                        {
                            await _client.SubscribeAsync(new MqttClientSubscribeOptions { TopicFilters = filters }, ct);
                        }
                        catch
                        {
                            lock (_subscriptions) _subscriptionsDue = true;
                            throw;
                        }
                    }

                    // A message leaves the queue only once sent, so one that fails on a drop goes
                    // out after the reconnect.
                    while (_messages.TryPeek(out var msg))
                    {
                        await _client.PublishAsync(msg, ct);
                        _messages.TryDequeue(out _);
                    }

                    await _wake.WaitAsync(ct);
                }
                catch (OperationCanceledException) when (ct.IsCancellationRequested)
                {
                    return;
                }
                catch (Exception)
                {
                    // The connection dropped while sending; the next round reconnects.
                    await Task.Delay(100, ct);
                }
            }
        }

        private static async Task InvokeAsync<T>(Func<T, Task> handlers, T args)
        {
            if (handlers == null) return;
            foreach (Func<T, Task> h in handlers.GetInvocationList())
            {
                await h(args);
            }
        }
    }
}
