// Stand-in for the HSCF remote-call library: the client side (connects to a service and may be called back).
using System;
using System.Linq;
using System.Net.Sockets;
using System.Threading;
using HSCF.Communication.Scs.Communication;
using HSCF.Communication.Scs.Communication.EndPoints;
using HSCF.Communication.Scs.Communication.EndPoints.Tcp;

namespace HSCF.Communication.ScsServices.Client
{
    /// <summary>A client of a service that serves T; calls go through ServiceProxy.</summary>
    public interface IScsServiceClient<out T> : IDisposable where T : class
    {
        T ServiceProxy { get; }

        void Connect();

        void Disconnect();

        event EventHandler Disconnected;
    }

    public static class ScsServiceClientBuilder
    {
        /// <summary>
        /// clientObject (may be null) answers the calls the service makes back to this client, for
        /// every interface that it implements.
        /// </summary>
        public static IScsServiceClient<T> CreateClient<T>(ScsEndPoint endPoint, object clientObject = null) where T : class
        {
            var tcp = endPoint as ScsTcpEndPoint ?? throw new ArgumentException("Only TCP end points are served.", nameof(endPoint));
            return new ScsServiceClient<T>(tcp, clientObject);
        }
    }

    internal class ScsServiceClient<T> : IScsServiceClient<T> where T : class
    {
        private readonly ScsTcpEndPoint _endPoint;
        private readonly object _clientObject;
        private ScsConnection _conn;
        private Timer _ping;

        /// <summary>Milliseconds to wait for the connection.</summary>
        private const int ConnectTimeout = 15000;

        public T ServiceProxy { get; private set; }
        public event EventHandler Disconnected;

        public ScsServiceClient(ScsTcpEndPoint endPoint, object clientObject)
        {
            _endPoint = endPoint;
            _clientObject = clientObject;
        }

        public void Connect()
        {
            var tcp = new TcpClient();
            var task = tcp.ConnectAsync(string.IsNullOrEmpty(_endPoint.IpAddress) ? "127.0.0.1" : _endPoint.IpAddress, _endPoint.TcpPort);
            try
            {
                if (!task.Wait(ConnectTimeout)) throw new TimeoutException("Connecting to " + _endPoint + " timed out.");
            }
            catch (AggregateException ae)
            {
                tcp.Close();
                throw new CommunicationException("Cannot connect to " + _endPoint + ": " + ae.InnerException?.Message, ae.InnerException);
            }
            _conn = new ScsConnection(tcp);
            _conn.ServiceLookup = name =>
            {
                var iface = _clientObject?.GetType().GetInterfaces().FirstOrDefault(i => i.FullName == name);
                return iface == null ? null : Tuple.Create(iface, _clientObject);
            };
            _conn.Closed += (s, e) =>
            {
                _ping?.Dispose();
                Disconnected?.Invoke(this, EventArgs.Empty);
            };
            ServiceProxy = RemoteInvoker.Create<T>(_conn);
            _conn.Start();
            // Keeps the service's idle timeout from dropping a quiet client.
            _ping = new Timer(_ => _conn.SendPing(), null, 30000, 30000);
        }

        public void Disconnect()
        {
            _conn?.Close();
        }

        public void Dispose()
        {
            Disconnect();
        }
    }
}
