// Stand-in for the HSCF remote-call library: the service side (a TCP listener serving objects to its clients).
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using HSCF.Communication.Scs.Communication;
using HSCF.Communication.Scs.Communication.EndPoints;
using HSCF.Communication.Scs.Communication.EndPoints.Tcp;

namespace HSCF.Communication.ScsServices.Service
{
    /// <summary>A client connected to a service application, seen from the service.</summary>
    public interface IScsServiceClient
    {
        long ClientId { get; }

        /// <summary>The client's address as "ip:port".</summary>
        string ipaddress { get; }

        CommunicationStates CommunicationState { get; }

        /// <summary>A proxy that calls the client's own object over the same connection.</summary>
        T GetClientProxy<T>() where T : class;

        void Disconnect();

        event EventHandler Disconnected;
    }

    public class ServiceClientEventArgs : EventArgs
    {
        public IScsServiceClient Client { get; }

        public ServiceClientEventArgs(IScsServiceClient client)
        {
            Client = client;
        }
    }

    public interface IScsServiceApplication
    {
        /// <summary>Milliseconds without any frame from a client after which it is dropped (0: never).</summary>
        int ConnectionTimeout { get; set; }

        void AddService<TServiceInterface, TServiceClass>(TServiceClass service)
            where TServiceClass : ScsService, TServiceInterface
            where TServiceInterface : class;

        void Start();

        void Stop();

        event EventHandler<ServiceClientEventArgs> ClientConnected;
    }

    public static class ScsServiceBuilder
    {
        public static IScsServiceApplication CreateService(ScsEndPoint endPoint)
        {
            var tcp = endPoint as ScsTcpEndPoint ?? throw new ArgumentException("Only TCP end points are served.", nameof(endPoint));
            return new ScsServiceApplication(tcp);
        }
    }

    /// <summary>
    /// Base of every served object. CurrentClient is the client whose call the running thread answers
    /// (one object serves all clients, so it is kept per call).
    /// </summary>
    public abstract class ScsService
    {
        [ThreadStatic] private static IScsServiceClient _currentClient;

        protected internal IScsServiceClient CurrentClient
        {
            get { return _currentClient; }
        }

        internal static void RunAs(IScsServiceClient client, Action call)
        {
            var before = _currentClient;
            _currentClient = client;
            try { call(); }
            finally { _currentClient = before; }
        }
    }

    internal class ScsServiceClient : IScsServiceClient
    {
        private readonly ScsConnection _conn;

        public long ClientId { get; }
        public string ipaddress => _conn.RemoteAddress;
        public CommunicationStates CommunicationState => _conn.IsConnected ? CommunicationStates.Connected : CommunicationStates.Disconnected;
        public event EventHandler Disconnected;

        internal ScsConnection Connection => _conn;

        public ScsServiceClient(long id, ScsConnection conn)
        {
            ClientId = id;
            _conn = conn;
            _conn.Closed += (s, e) => Disconnected?.Invoke(this, EventArgs.Empty);
        }

        public T GetClientProxy<T>() where T : class
        {
            return RemoteInvoker.Create<T>(_conn);
        }

        public void Disconnect()
        {
            _conn.Close();
        }
    }

    internal class ScsServiceApplication : IScsServiceApplication
    {
        private readonly ScsTcpEndPoint _endPoint;
        private readonly ConcurrentDictionary<string, Tuple<Type, object>> _services = new ConcurrentDictionary<string, Tuple<Type, object>>();
        private readonly ConcurrentDictionary<long, ScsServiceClient> _clients = new ConcurrentDictionary<long, ScsServiceClient>();
        private TcpListener _listener;
        private Timer _idleTimer;
        private long _nextClientId;

        public int ConnectionTimeout { get; set; }
        public event EventHandler<ServiceClientEventArgs> ClientConnected;

        public ScsServiceApplication(ScsTcpEndPoint endPoint)
        {
            _endPoint = endPoint;
        }

        public void AddService<TServiceInterface, TServiceClass>(TServiceClass service)
            where TServiceClass : ScsService, TServiceInterface
            where TServiceInterface : class
        {
            if (service == null) throw new ArgumentNullException(nameof(service));
            var key = typeof(TServiceInterface).FullName;
            if (!_services.TryAdd(key, Tuple.Create(typeof(TServiceInterface), (object)service)))
                throw new InvalidOperationException("Service " + key + " is already added.");
        }

        public void Start()
        {
            var ip = string.IsNullOrEmpty(_endPoint.IpAddress) ? IPAddress.Any : ResolveAddress(_endPoint.IpAddress);
            _listener = new TcpListener(ip, _endPoint.TcpPort);
            _listener.Start();
            new Thread(AcceptLoop) { IsBackground = true, Name = "HSCF listener " + _endPoint }.Start();
            _idleTimer = new Timer(_ => DropIdle(), null, 1000, 1000);
        }

        private static IPAddress ResolveAddress(string host)
        {
            if (IPAddress.TryParse(host, out var ip)) return ip;
            return Dns.GetHostAddresses(host).First(a => a.AddressFamily == AddressFamily.InterNetwork);
        }

        private void AcceptLoop()
        {
            while (true)
            {
                TcpClient tcp;
                try { tcp = _listener.AcceptTcpClient(); }
                catch (Exception) { return; }
                var conn = new ScsConnection(tcp);
                var client = new ScsServiceClient(Interlocked.Increment(ref _nextClientId), conn);
                conn.ServiceLookup = name => _services.TryGetValue(name, out var s) ? s : null;
                conn.CallScope = call => ScsService.RunAs(client, call);
                conn.Closed += (s, e) => _clients.TryRemove(client.ClientId, out _);
                _clients[client.ClientId] = client;
                ClientConnected?.Invoke(this, new ServiceClientEventArgs(client));
                conn.Start();
            }
        }

        private void DropIdle()
        {
            if (ConnectionTimeout <= 0) return;
            foreach (var c in _clients.Values)
                if ((DateTime.UtcNow - c.Connection.LastReceived).TotalMilliseconds > ConnectionTimeout)
                    c.Disconnect();
        }

        public void Stop()
        {
            _idleTimer?.Dispose();
            try { _listener?.Stop(); } catch { }
            foreach (var c in _clients.Values) c.Disconnect();
        }
    }
}
