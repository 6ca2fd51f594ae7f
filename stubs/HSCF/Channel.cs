// Stand-in for the outside TCP service framework (HSCF): the wire (framed BinaryFormatter messages) and the call proxies.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Threading;

namespace HSCF.Communication.Scs.Communication
{
    /// <summary>State of a connection.</summary>
    public enum CommunicationStates { Connected, Disconnected }

    /// <summary>Thrown when a call can't be made or answered over the connection.</summary>
    [Serializable]
    public class CommunicationException : Exception
    {
        public CommunicationException(string message) : base(message) { }
        protected CommunicationException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }

    [Serializable]
    internal sealed class CallMessage
    {
        public long Id;
        public string Interface;
        public string Method;
        public string[] ParamTypes;
        public object[] Args;
    }

    [Serializable]
    internal sealed class ReplyMessage
    {
        public long Id;
        public object Return;
        public object[] Args;   // sent back only when the method has ByRef parameters
        public Exception Error;
    }

    /// <summary>One TCP connection: sends calls and waits for their replies, and runs the calls that come in on the
    /// objects it serves. Both ends are alike, so the server can call back into the client.</summary>
    internal sealed class RpcChannel
    {
        [ThreadStatic] internal static object CurrentOwner;
        static readonly ConcurrentDictionary<string, MethodInfo> methodCache = new ConcurrentDictionary<string, MethodInfo>();

        readonly TcpClient tcp;
        readonly NetworkStream stream;
        readonly object writeLock = new object();
        readonly Func<string, KeyValuePair<Type, object>> resolve;
        readonly ConcurrentDictionary<long, Pending> pending = new ConcurrentDictionary<long, Pending>();
        long nextId;
        int closed;

        internal object Owner;       // the client object that CurrentClient gives while a call from this connection runs
        internal int Timeout = 480000;
        internal event EventHandler Closed;

        sealed class Pending { public readonly ManualResetEventSlim Done = new ManualResetEventSlim(); public ReplyMessage Reply; }

        internal RpcChannel(TcpClient tcp, Func<string, KeyValuePair<Type, object>> resolve)
        {
            this.tcp = tcp;
            tcp.NoDelay = true;
            stream = tcp.GetStream();
            this.resolve = resolve;
        }

        internal bool IsOpen { get { return closed == 0; } }

        internal void Start()
        {
            new Thread(ReadLoop) { IsBackground = true, Name = "HSCF reader" }.Start();
        }

        void ReadLoop()
        {
            try
            {
                var formatter = new BinaryFormatter();
                var header = new byte[4];
                while (true)
                {
                    ReadExactly(header);
                    var body = new byte[BitConverter.ToInt32(header, 0)];
                    ReadExactly(body);
                    object msg = formatter.Deserialize(new MemoryStream(body));
                    var call = msg as CallMessage;
                    if (call != null)
                    {
                        ThreadPool.QueueUserWorkItem(_ => Handle(call));
                        continue;
                    }
                    var reply = msg as ReplyMessage;
                    Pending p;
                    if (reply != null && pending.TryGetValue(reply.Id, out p))
                    {
                        p.Reply = reply;
                        p.Done.Set();
                    }
                }
            }
            catch (Exception)
            {
                // the connection ended or sent something unreadable: close it
            }
            Close();
        }

        void ReadExactly(byte[] buffer)
        {
            int read = 0;
            while (read < buffer.Length)
            {
                int n = stream.Read(buffer, read, buffer.Length - read);
                if (n <= 0) throw new EndOfStreamException();
                read += n;
            }
        }

        void Send(object message)
        {
            var ms = new MemoryStream();
            ms.Write(new byte[4], 0, 4);
            new BinaryFormatter().Serialize(ms, message);
            byte[] data = ms.GetBuffer();
            Array.Copy(BitConverter.GetBytes((int)ms.Length - 4), data, 4);
            lock (writeLock)
            {
                stream.Write(data, 0, (int)ms.Length);
            }
        }

        /// <summary>Sends a call and waits for its reply.</summary>
        internal ReplyMessage Call(CallMessage message)
        {
            if (!IsOpen) throw new CommunicationException("Not connected.");
            message.Id = Interlocked.Increment(ref nextId);
            var p = new Pending();
            pending[message.Id] = p;
            try
            {
                Send(message);
                if (!p.Done.Wait(Timeout > 0 ? Timeout : -1))
                    throw new TimeoutException("Remote call " + message.Method + " timed out after " + Timeout + " ms.");
            }
            finally
            {
                pending.TryRemove(message.Id, out p);
            }
            if (p.Reply == null) throw new CommunicationException("Connection closed during call " + message.Method + ".");
            return p.Reply;
        }

        void Handle(CallMessage call)
        {
            var reply = new ReplyMessage { Id = call.Id };
            object previous = CurrentOwner;
            try
            {
                CurrentOwner = Owner;
                KeyValuePair<Type, object> target = resolve(call.Interface);
                if (target.Value == null) throw new CommunicationException("No service " + call.Interface + " here.");
                MethodInfo method = FindMethod(target.Key, call.Method, call.ParamTypes);
                reply.Return = method.Invoke(target.Value, call.Args);
                if (method.GetParameters().Any(pi => pi.ParameterType.IsByRef)) reply.Args = call.Args;
            }
            catch (TargetInvocationException ex)
            {
                reply.Error = ex.InnerException ?? ex;
            }
            catch (Exception ex)
            {
                reply.Error = ex;
            }
            finally
            {
                CurrentOwner = previous;
            }
            try
            {
                Send(reply);
            }
            catch (SerializationException ex)
            {
                string what = reply.Error != null ? reply.Error.GetType().FullName + ": " + reply.Error.Message : "The result of " + call.Method + " could not be sent: " + ex.Message;
                TrySend(new ReplyMessage { Id = call.Id, Error = new CommunicationException(what) });
            }
            catch (Exception)
            {
                Close();
            }
        }

        void TrySend(ReplyMessage reply)
        {
            try { Send(reply); } catch (Exception) { Close(); }
        }

        static MethodInfo FindMethod(Type type, string name, string[] paramTypes)
        {
            string key = type.AssemblyQualifiedName + "|" + name + "|" + string.Join(",", paramTypes);
            return methodCache.GetOrAdd(key, _ =>
            {
                var types = new List<Type> { type };
                if (type.IsInterface) types.AddRange(type.GetInterfaces());
                var candidates = types.SelectMany(t => t.GetMethods(BindingFlags.Public | BindingFlags.Instance)).Where(m => m.Name == name).ToList();
                MethodInfo found = candidates.FirstOrDefault(m => m.GetParameters().Select(p => p.ParameterType.FullName).SequenceEqual(paramTypes))
                    ?? candidates.FirstOrDefault(m => m.GetParameters().Length == paramTypes.Length);
                if (found == null) throw new MissingMethodException(type.FullName, name);
                return found;
            });
        }

        internal void Close()
        {
            if (Interlocked.Exchange(ref closed, 1) != 0) return;
            try { tcp.Close(); } catch (Exception) { }
            foreach (Pending p in pending.Values) p.Done.Set();
            EventHandler handler = Closed;
            if (handler != null) handler(Owner, EventArgs.Empty);
        }

        /// <summary>A proxy of interface T whose calls go over this connection.</summary>
        internal T CreateProxy<T>() where T : class
        {
            return (T)new RemoteProxy(typeof(T), this).GetTransparentProxy();
        }

        sealed class RemoteProxy : RealProxy
        {
            readonly RpcChannel channel;
            readonly Type type;

            public RemoteProxy(Type type, RpcChannel channel) : base(type)
            {
                this.type = type;
                this.channel = channel;
            }

            public override IMessage Invoke(IMessage msg)
            {
                var call = (IMethodCallMessage)msg;
                var method = (MethodInfo)call.MethodBase;
                object[] args = call.Args;
                try
                {
                    if (method.DeclaringType == typeof(object))
                    {
                        object local = method.Name == "GetHashCode" ? (object)GetHashCode()
                            : method.Name == "Equals" ? (object)ReferenceEquals(GetTransparentProxy(), args[0])
                            : method.Name == "GetType" ? (object)type
                            : "Proxy of " + type.FullName;
                        return new ReturnMessage(local, null, 0, call.LogicalCallContext, call);
                    }
                    ReplyMessage reply = channel.Call(new CallMessage
                    {
                        Interface = type.FullName,
                        Method = method.Name,
                        ParamTypes = method.GetParameters().Select(p => p.ParameterType.FullName).ToArray(),
                        Args = args
                    });
                    if (reply.Error != null) return new ReturnMessage(reply.Error, call);
                    object[] outArgs = reply.Args ?? args;
                    return new ReturnMessage(reply.Return, outArgs, outArgs.Length, call.LogicalCallContext, call);
                }
                catch (Exception ex)
                {
                    return new ReturnMessage(ex, call);
                }
            }
        }
    }
}
