// Stand-in for the ZWaveJS.NET client library: the driver, a client of the Z-Wave JS server websocket protocol (ClientWebSocket + Newtonsoft.Json).
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net.WebSockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ZWaveJS.NET
{
    public class Driver
    {
        public delegate void DriverReadyEvent();
        public delegate void StartUpErrorEvent(string message);
        public delegate void ConnectionLostEvent(string message);
        public delegate bool UnexpectedHostExitEvent();

        public event DriverReadyEvent DriverReady;
        public event StartUpErrorEvent StartUpError;
        public event ConnectionLostEvent ConnectionLost;
        public event UnexpectedHostExitEvent UnexpectedHostExit;

        private readonly Uri _uri;
        private readonly int _schemaVersion;
        private readonly int _retryMs;
        private ClientWebSocket _socket;
        private CancellationTokenSource _cts = new CancellationTokenSource();
        private readonly ConcurrentDictionary<string, TaskCompletionSource<JObject>> _pending = new ConcurrentDictionary<string, TaskCompletionSource<JObject>>();
        private readonly BlockingCollection<Action> _events = new BlockingCollection<Action>();
        private readonly SemaphoreSlim _sendLock = new SemaphoreSlim(1, 1);
        private long _messageId;
        private bool _destroyed;

        public Controller Controller { get; private set; }

        /// <param name="serverUri">ws://host:port of the Z-Wave JS server</param>
        /// <param name="schemaVersion">API schema asked of the server</param>
        /// <param name="retryMs">wait between connection attempts</param>
        public Driver(Uri serverUri, int schemaVersion, int retryMs)
        {
            _uri = serverUri;
            _schemaVersion = schemaVersion;
            _retryMs = retryMs;
            var eventThread = new Thread(() =>
            {
                foreach (var a in _events.GetConsumingEnumerable())
                {
                    try { a(); } catch { }
                }
            }) { IsBackground = true, Name = "ZWaveJS.NET events" };
            eventThread.Start();
        }

        /// <summary>Connects in the background, retrying until the server answers or Destroy is called.</summary>
        public void Start()
        {
            Task.Run(ConnectLoop);
        }

        public void Destroy()
        {
            _destroyed = true;
            _cts.Cancel();
            try { _socket?.Abort(); } catch { }
            _events.CompleteAdding();
            foreach (var p in _pending.Values) p.TrySetCanceled();
        }

        public async Task<CMDResult> SoftReset()
        {
            return ToResult(await Command("driver.soft_reset", null));
        }

        public async Task<CMDResult> HardReset()
        {
            return ToResult(await Command("driver.hard_reset", null));
        }

        private async Task ConnectLoop()
        {
            while (!_destroyed)
            {
                try
                {
                    _socket = new ClientWebSocket();
                    await _socket.ConnectAsync(_uri, _cts.Token);
                }
                catch (Exception ex)
                {
                    if (_destroyed) return;
                    Raise(() => StartUpError?.Invoke($"Could not connect to the server, Connection will continue to try ({ex.Message})"));
                    try { await Task.Delay(_retryMs, _cts.Token); } catch { return; }
                    continue;
                }

                string reason = await ReceiveLoop();
                if (_destroyed) return;
                Raise(() => ConnectionLost?.Invoke(reason));
                var restart = false;
                var wait = new ManualResetEventSlim();
                Raise(() => { restart = UnexpectedHostExit?.Invoke() ?? false; wait.Set(); });
                wait.Wait();
                if (!restart) return;
            }
        }

        private async Task<string> ReceiveLoop()
        {
            var buffer = new byte[64 * 1024];
            try
            {
                while (_socket.State == WebSocketState.Open)
                {
                    using (var ms = new MemoryStream())
                    {
                        WebSocketReceiveResult r;
                        do
                        {
                            r = await _socket.ReceiveAsync(new ArraySegment<byte>(buffer), _cts.Token);
                            if (r.MessageType == WebSocketMessageType.Close) return "The server closed the connection";
                            ms.Write(buffer, 0, r.Count);
                        } while (!r.EndOfMessage);
                        Handle(JObject.Parse(Encoding.UTF8.GetString(ms.ToArray())));
                    }
                }
                return "Connection closed";
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
            finally
            {
                foreach (var p in _pending) p.Value.TrySetException(new IOException("Connection to the server lost"));
                _pending.Clear();
            }
        }

        private void Handle(JObject msg)
        {
            switch ((string)msg["type"])
            {
                case "version":
                    Task.Run(Handshake);
                    break;
                case "result":
                    if (_pending.TryRemove((string)msg["messageId"], out var tcs)) tcs.TrySetResult(msg);
                    break;
                case "event":
                    var ev = (JObject)msg["event"];
                    Raise(() => Controller?.HandleEvent(ev));
                    break;
            }
        }

        private async Task Handshake()
        {
            try
            {
                var schema = await Command("set_api_schema", new JObject { ["schemaVersion"] = _schemaVersion });
                if (!(bool)schema["success"])
                {
                    Raise(() => StartUpError?.Invoke($"The server refused schema {_schemaVersion}: {schema["errorCode"]}"));
                    return;
                }
                var listen = await Command("start_listening", null);
                var state = (JObject)listen["result"]?["state"];
                if (state == null)
                {
                    Raise(() => StartUpError?.Invoke($"start_listening failed: {listen["errorCode"]}"));
                    return;
                }
                Raise(() =>
                {
                    Controller = new Controller(this, (JObject)state["controller"], (JArray)state["nodes"], Controller?.Nodes);
                    DriverReady?.Invoke();
                });
            }
            catch (Exception ex)
            {
                Raise(() => StartUpError?.Invoke(ex.Message));
            }
        }

        /// <summary>Queues an event handler call on the driver's own event thread, so handlers may wait for command results.</summary>
        internal void Raise(Action a)
        {
            if (!_events.IsAddingCompleted)
            {
                try { _events.Add(a); } catch (InvalidOperationException) { }
            }
        }

        /// <summary>Sends one command and returns the server's result message.</summary>
        internal async Task<JObject> Command(string command, JObject args)
        {
            var id = Interlocked.Increment(ref _messageId).ToString();
            var msg = args != null ? (JObject)args.DeepClone() : new JObject();
            msg["messageId"] = id;
            msg["command"] = command;
            var tcs = new TaskCompletionSource<JObject>(TaskCreationOptions.RunContinuationsAsynchronously);
            _pending[id] = tcs;
            var bytes = Encoding.UTF8.GetBytes(msg.ToString(Formatting.None));
            await _sendLock.WaitAsync();
            try
            {
                if (_socket == null || _socket.State != WebSocketState.Open) throw new IOException("Not connected to the Z-Wave JS server");
                await _socket.SendAsync(new ArraySegment<byte>(bytes), WebSocketMessageType.Text, true, _cts.Token);
            }
            catch
            {
                _pending.TryRemove(id, out _);
                throw;
            }
            finally
            {
                _sendLock.Release();
            }
            return await tcs.Task;
        }

        /// <summary>Turns a result message into a CMDResult; convert makes the payload from the result object.</summary>
        internal static CMDResult ToResult(JObject msg, Func<JObject, object> convert = null)
        {
            if (!(bool)msg["success"])
            {
                var message = (string)msg["zwaveErrorMessage"] ?? (string)msg["message"] ?? (string)msg["errorCode"];
                return CMDResult.Fail((string)msg["zwaveErrorCodeName"] ?? (string)msg["errorCode"], message);
            }
            var result = msg["result"] as JObject ?? new JObject();
            return CMDResult.Ok(convert != null ? convert(result) : result);
        }

        internal static CMDResult<T> ToTypedResult<T>(JObject msg, Func<JObject, T> convert)
        {
            var r = ToResult(msg, o => (object)convert(o));
            var t = new CMDResult<T> { Success = r.Success, Message = r.Message, ErrorCode = r.ErrorCode, PayloadType = typeof(T) };
            ((CMDResult)t).ResultPayload = r.ResultPayload;
            return t;
        }
    }
}
