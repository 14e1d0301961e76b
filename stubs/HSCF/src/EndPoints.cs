// Stand-in for the HSCF remote-call library: the TCP end point a service listens on or a client connects to.
namespace HSCF.Communication.Scs.Communication.EndPoints
{
    /// <summary>Where a service listens or a client connects.</summary>
    public abstract class ScsEndPoint
    {
    }
}

namespace HSCF.Communication.Scs.Communication.EndPoints.Tcp
{
    /// <summary>An IP address (or host name) and a TCP port.</summary>
    public class ScsTcpEndPoint : ScsEndPoint
    {
        public string IpAddress { get; set; }
        public int TcpPort { get; set; }

        /// <summary>Listens on every address.</summary>
        public ScsTcpEndPoint(int tcpPort) : this(null, tcpPort)
        {
        }

        public ScsTcpEndPoint(string ipAddress, int port)
        {
            IpAddress = ipAddress;
            TcpPort = port;
        }

        public override string ToString()
        {
            return (string.IsNullOrEmpty(IpAddress) ? "0.0.0.0" : IpAddress) + ":" + TcpPort;
        }
    }
}
