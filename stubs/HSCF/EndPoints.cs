// Stand-in for the outside TCP service framework (HSCF): end points.
using System.Net;

namespace HSCF.Communication.Scs.Communication.EndPoints
{
    /// <summary>Where a service listens or a client connects.</summary>
    public abstract class ScsEndPoint
    {
    }
}

namespace HSCF.Communication.Scs.Communication.EndPoints.Tcp
{
    /// <summary>A TCP end point: IP address (or host name) and port.</summary>
    [System.Serializable]
    public sealed class ScsTcpEndPoint : ScsEndPoint
    {
        public string IpAddress { get; set; }
        public int TcpPort { get; private set; }

        public ScsTcpEndPoint(int tcpPort) { TcpPort = tcpPort; }

        public ScsTcpEndPoint(string ipAddress, int port)
        {
            IpAddress = ipAddress;
            TcpPort = port;
        }

        internal ScsTcpEndPoint(IPEndPoint ep) : this(ep.Address.ToString(), ep.Port) { }

        public override string ToString()
        {
            return string.IsNullOrEmpty(IpAddress) ? "tcp://" + TcpPort : "tcp://" + IpAddress + ":" + TcpPort;
        }
    }
}
