// Stand-in for the HSCF remote-call library: one TCP connection that carries calls both ways.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace HSCF.Communication.Scs.Communication
{
    /// <summary>
    /// Reads frames on its own thread, runs each incoming call on a thread of its own (so a call may
    /// call back over the same connection), and matches results to the calls waiting for them.
    /// </summary>
    internal class ScsConnection
    {
        private readonly TcpClient _tcp;
        private readonly Stream _stream;
        private readonly ConcurrentDictionary<long, Pending> _pending = new ConcurrentDictionary<long, Pending>();
        private long _nextId;
        private int _closed;

        /// <summary>Finds the object that serves an interface (by full name) and that interface's type.</summary>
        public Func<string, Tuple<Type, object>> ServiceLookup { get; set; }

        /// <summary>Runs around each incoming call, e.g. to set the service's current client.</summary>
        public Action<Action> CallScope { get; set; } = a => a();

        public event EventHandler Closed;

        public DateTime LastReceived { get; private set; } = DateTime.UtcNow;
        public string RemoteAddress { get; }
        public bool IsConnected => _closed == 0;

        private class Pending
        {
            public readonly ManualResetEventSlim Done = new ManualResetEventSlim();
            public WireMessage Answer;
        }

        public ScsConnection(TcpClient tcp)
        {
            _tcp = tcp;
            _tcp.NoDelay = true;
            _stream = tcp.GetStream();
            RemoteAddress = tcp.Client.RemoteEndPoint?.ToString() ?? "";
        }

        public void Start()
        {
            new Thread(ReadLoop) { IsBackground = true, Name = "HSCF reader " + RemoteAddress }.Start();
        }

        private void ReadLoop()
        {
            try
            {
                while (true)
                {
                    var msg = Wire.ReadFrame(_stream);
                    if (msg == null) break;
                    LastReceived = DateTime.UtcNow;
                    switch (msg.Kind)
                    {
                        case Wire.Call:
                            new Thread(() => CallScope(() => Answer(msg))) { IsBackground = true }.Start();
                            break;
                        case Wire.Result:
                        case Wire.Error:
                            if (_pending.TryRemove(msg.Id, out var p))
                            {
                                p.Answer = msg;
                                p.Done.Set();
                            }
                            break;
                    }
                }
            }
            catch (Exception)
            {
                // A broken stream ends the connection like a closed one.
            }
            Close();
        }

        private void Answer(WireMessage call)
        {
            WireMessage reply;
            try
            {
                var svc = ServiceLookup?.Invoke(call.Interface);
                if (svc == null) throw new InvalidOperationException("No service for " + call.Interface);
                var method = FindMethod(svc.Item1, call.Method, call.Signature);
                var pars = method.GetParameters();
                var args = new object[pars.Length];
                for (int i = 0; i < pars.Length; i++)
                    args[i] = i < call.Args.Length ? Wire.FromToken(call.Args[i], pars[i].ParameterType.IsByRef ? pars[i].ParameterType.GetElementType() : pars[i].ParameterType)
                        : (pars[i].HasDefaultValue ? pars[i].DefaultValue : null);
                object result;
                try
                {
                    result = method.Invoke(svc.Item2, args);
                }
                catch (TargetInvocationException tie) when (tie.InnerException != null)
                {
                    throw tie.InnerException;
                }
                reply = new WireMessage { Kind = Wire.Result, Id = call.Id, Result = method.ReturnType == typeof(void) ? null : Wire.ToToken(result, method.ReturnType) };
            }
            catch (Exception ex)
            {
                reply = new WireMessage { Kind = Wire.Error, Id = call.Id, Error = ex.Message };
            }
            try
            {
                Wire.WriteFrame(_stream, reply);
            }
            catch (Exception)
            {
                Close();
            }
        }

        /// <summary>Methods of the interface and the interfaces it inherits, by name and parameter types.</summary>
        private static MethodInfo FindMethod(Type iface, string name, string[] signature)
        {
            var all = new[] { iface }.Concat(iface.GetInterfaces()).SelectMany(t => t.GetMethods()).Where(m => m.Name == name).ToList();
            var match = all.FirstOrDefault(m => signature != null && m.GetParameters().Select(p => Wire.SigName(p.ParameterType)).SequenceEqual(signature))
                        ?? all.FirstOrDefault(m => signature != null && m.GetParameters().Length == signature.Length)
                        ?? all.FirstOrDefault();
            if (match == null) throw new MissingMethodException(iface.FullName, name);
            return match;
        }

        /// <summary>Calls a member of an interface that the other end serves and waits for its answer.</summary>
        public object Call(Type iface, MethodInfo method, object[] args)
        {
            if (!IsConnected) throw new CommunicationException("The connection to " + RemoteAddress + " is closed.");
            var pars = method.GetParameters();
            var id = Interlocked.Increment(ref _nextId);
            var msg = new WireMessage
            {
                Kind = Wire.Call,
                Id = id,
                Interface = iface.FullName,
                Method = method.Name,
                Signature = pars.Select(p => Wire.SigName(p.ParameterType)).ToArray(),
                Args = pars.Select((p, i) => Wire.ToToken(args != null && i < args.Length ? args[i] : null, p.ParameterType.IsByRef ? p.ParameterType.GetElementType() : p.ParameterType)).ToArray(),
            };
            var pending = new Pending();
            _pending[id] = pending;
            try
            {
                Wire.WriteFrame(_stream, msg);
            }
            catch (Exception ex)
            {
                _pending.TryRemove(id, out _);
                Close();
                throw new CommunicationException("Sending to " + RemoteAddress + " failed: " + ex.Message, ex);
            }
            pending.Done.Wait();
            var answer = pending.Answer;
            if (answer == null) throw new CommunicationException("The connection to " + RemoteAddress + " closed during " + method.Name);
            if (answer.Kind == Wire.Error) throw new ScsRemoteException(answer.Error);
            return method.ReturnType == typeof(void) ? null : Wire.FromToken(answer.Result, method.ReturnType);
        }

        public void SendPing()
        {
            try { Wire.WriteFrame(_stream, new WireMessage { Kind = Wire.Ping }); }
            catch (Exception) { Close(); }
        }

        public void Close()
        {
            if (Interlocked.Exchange(ref _closed, 1) != 0) return;
            try { _tcp.Close(); } catch { }
            foreach (var id in _pending.Keys.ToList())
                if (_pending.TryRemove(id, out var p)) p.Done.Set();
            Closed?.Invoke(this, EventArgs.Empty);
        }
    }

    /// <summary>A transparent proxy: each member call of T goes over the connection.</summary>
    public class RemoteInvoker : DispatchProxy
    {
        internal ScsConnection Connection;
        internal Type Interface;

        internal static T Create<T>(ScsConnection connection)
        {
            var proxy = DispatchProxy.Create<T, RemoteInvoker>();
            var inv = (RemoteInvoker)(object)proxy;
            inv.Connection = connection;
            inv.Interface = typeof(T);
            return proxy;
        }

        protected override object Invoke(MethodInfo targetMethod, object[] args)
        {
            return Connection.Call(Interface, targetMethod, args);
        }
    }
}
