// Stand-in for the outside TCP service framework (HSCF): the client side (a plug-in process connecting to a service).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using HSCF.Communication.Scs.Communication;
using HSCF.Communication.Scs.Communication.EndPoints;
using HSCF.Communication.Scs.Communication.EndPoints.Tcp;

namespace HSCF.Communication.ScsServices.Client
{
    /// <summary>A connection to a service of interface T; ServiceProxy calls it, the client object answers its callbacks.</summary>
    public interface IScsServiceClient<out T> : IDisposable where T : class
    {
        event EventHandler Connected;
        event EventHandler Disconnected;
        /// <summary>Milliseconds a call may take (0 or less: no limit).</summary>
        int Timeout { get; set; }
        CommunicationStates CommunicationState { get; }
        T ServiceProxy { get; }
        void Connect();
        void Disconnect();
    }

    public static class ScsServiceClientBuilder
    {
        public static IScsServiceClient<T> CreateClient<T>(ScsEndPoint endpoint, object clientObject = null) where T : class
        {
            return new ScsServiceClient<T>((ScsTcpEndPoint)endpoint, clientObject);
        }

        public static IScsServiceClient<T> CreateClient<T>(string endpointAddress, object clientObject = null) where T : class
        {
            var uri = new Uri(endpointAddress);
            return CreateClient<T>(new ScsTcpEndPoint(uri.Host, uri.Port), clientObject);
        }
    }

    internal sealed class ScsServiceClient<T> : IScsServiceClient<T> where T : class
    {
        readonly ScsTcpEndPoint endPoint;
        readonly object clientObject;
        RpcChannel channel;
        T proxy;

        public event EventHandler Connected;
        public event EventHandler Disconnected;
        int timeout = 480000;

        public int Timeout
        {
            get { return timeout; }
            set { timeout = value; if (channel != null) channel.Timeout = value; }
        }

        internal ScsServiceClient(ScsTcpEndPoint endPoint, object clientObject)
        {
            this.endPoint = endPoint;
            this.clientObject = clientObject;
        }

        public CommunicationStates CommunicationState
        {
            get { return channel != null && channel.IsOpen ? CommunicationStates.Connected : CommunicationStates.Disconnected; }
        }

        public T ServiceProxy
        {
            get
            {
                if (proxy == null) throw new CommunicationException("Not connected.");
                return proxy;
            }
        }

        public void Connect()
        {
            var tcp = new TcpClient();
            tcp.Connect(string.IsNullOrEmpty(endPoint.IpAddress) ? "127.0.0.1" : endPoint.IpAddress, endPoint.TcpPort);
            var ch = new RpcChannel(tcp, Resolve) { Timeout = Timeout, Owner = this };
            ch.Closed += (s, e) => { EventHandler handler = Disconnected; if (handler != null) handler(this, EventArgs.Empty); };
            channel = ch;
            proxy = ch.CreateProxy<T>();
            ch.Start();
            EventHandler connected = Connected;
            if (connected != null) connected(this, EventArgs.Empty);
        }

        // Calls from the service go to the client object, through the interface they name where it has one.
        KeyValuePair<Type, object> Resolve(string interfaceName)
        {
            if (clientObject == null) return default(KeyValuePair<Type, object>);
            Type type = clientObject.GetType().GetInterfaces().FirstOrDefault(i => i.FullName == interfaceName) ?? clientObject.GetType();
            return new KeyValuePair<Type, object>(type, clientObject);
        }

        public void Disconnect()
        {
            if (channel != null) channel.Close();
        }

        public void Dispose()
        {
            Disconnect();
        }
    }
}
