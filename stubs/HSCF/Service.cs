// Stand-in for the outside TCP service framework (HSCF): the service side (publishing objects on a TCP port).
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using HSCF.Communication.Scs.Communication;
using HSCF.Communication.Scs.Communication.EndPoints;
using HSCF.Communication.Scs.Communication.EndPoints.Tcp;

namespace HSCF.Communication.ScsServices.Service
{
    /// <summary>Marks a class or interface as a service.</summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Interface)]
    public sealed class ScsServiceAttribute : Attribute
    {
        public string Version { get; set; }
    }

    /// <summary>Base of the published classes: CurrentClient is the client whose call is running on this thread.</summary>
    [Serializable]
    public abstract class ScsService
    {
        protected internal IScsServiceClient CurrentClient
        {
            get { return RpcChannel.CurrentOwner as IScsServiceClient; }
        }
    }

    /// <summary>A connected client, as the service sees it.</summary>
    public interface IScsServiceClient
    {
        event EventHandler Disconnected;
        long ClientId { get; }
        ScsEndPoint RemoteEndPoint { get; }
        string ipaddress { get; }
        CommunicationStates CommunicationState { get; }
        T GetClientProxy<T>() where T : class;
        void Disconnect();
    }

    public class ServiceClientEventArgs : EventArgs
    {
        public IScsServiceClient Client { get; private set; }
        public ServiceClientEventArgs(IScsServiceClient client) { Client = client; }
    }

    public interface IScsServiceApplication
    {
        event EventHandler<ServiceClientEventArgs> ClientConnected;
        /// <summary>Milliseconds a call into a client may take.</summary>
        int ConnectionTimeout { get; set; }
        void AddService<TServiceInterface, TServiceClass>(TServiceClass service) where TServiceClass : ScsService;
        void Start();
        void Stop();
    }

    public static class ScsServiceBuilder
    {
        public static IScsServiceApplication CreateService(ScsEndPoint endPoint)
        {
            return new ScsServiceApplication((ScsTcpEndPoint)endPoint);
        }
    }

    internal sealed class ScsServiceApplication : IScsServiceApplication
    {
        static long lastClientId;
        readonly ScsTcpEndPoint endPoint;
        readonly ConcurrentDictionary<string, KeyValuePair<Type, object>> services = new ConcurrentDictionary<string, KeyValuePair<Type, object>>();
        readonly ConcurrentDictionary<long, ServiceClient> clients = new ConcurrentDictionary<long, ServiceClient>();
        TcpListener listener;

        public event EventHandler<ServiceClientEventArgs> ClientConnected;
        public int ConnectionTimeout { get; set; }

        internal ScsServiceApplication(ScsTcpEndPoint endPoint)
        {
            this.endPoint = endPoint;
            ConnectionTimeout = 480000;
        }

        public void AddService<TServiceInterface, TServiceClass>(TServiceClass service) where TServiceClass : ScsService
        {
            if (service == null) throw new ArgumentNullException("service");
            services[typeof(TServiceInterface).FullName] = new KeyValuePair<Type, object>(typeof(TServiceInterface), service);
        }

        public void Start()
        {
            // Listens on every interface of this machine, so clients on this machine reach it on 127.0.0.1 too.
            listener = new TcpListener(IPAddress.Any, endPoint.TcpPort);
            listener.Start();
            new Thread(AcceptLoop) { IsBackground = true, Name = "HSCF listener " + endPoint.TcpPort }.Start();
        }

        public void Stop()
        {
            if (listener != null) listener.Stop();
            foreach (ServiceClient client in clients.Values) client.Disconnect();
        }

        void AcceptLoop()
        {
            TcpListener l = listener;
            while (true)
            {
                TcpClient tcp;
                try { tcp = l.AcceptTcpClient(); }
                catch (Exception) { return; }   // stopped
                var channel = new RpcChannel(tcp, Resolve) { Timeout = ConnectionTimeout };
                var client = new ServiceClient(Interlocked.Increment(ref lastClientId), channel, new ScsTcpEndPoint((IPEndPoint)tcp.Client.RemoteEndPoint));
                clients[client.ClientId] = client;
                channel.Closed += (s, e) => { ServiceClient gone; clients.TryRemove(client.ClientId, out gone); };
                channel.Start();
                EventHandler<ServiceClientEventArgs> handler = ClientConnected;
                if (handler != null) handler(this, new ServiceClientEventArgs(client));
            }
        }

        KeyValuePair<Type, object> Resolve(string interfaceName)
        {
            KeyValuePair<Type, object> service;
            services.TryGetValue(interfaceName, out service);
            return service;
        }
    }

    internal sealed class ServiceClient : IScsServiceClient
    {
        readonly RpcChannel channel;

        public event EventHandler Disconnected;
        public long ClientId { get; private set; }
        public ScsEndPoint RemoteEndPoint { get; private set; }
        public string ipaddress { get { return ((ScsTcpEndPoint)RemoteEndPoint).IpAddress; } }
        public CommunicationStates CommunicationState { get { return channel.IsOpen ? CommunicationStates.Connected : CommunicationStates.Disconnected; } }

        internal ServiceClient(long id, RpcChannel channel, ScsTcpEndPoint remote)
        {
            ClientId = id;
            RemoteEndPoint = remote;
            this.channel = channel;
            channel.Owner = this;
            channel.Closed += (s, e) => { EventHandler handler = Disconnected; if (handler != null) handler(this, EventArgs.Empty); };
        }

        public T GetClientProxy<T>() where T : class
        {
            return channel.CreateProxy<T>();
        }

        public void Disconnect()
        {
            channel.Close();
        }
    }
}
