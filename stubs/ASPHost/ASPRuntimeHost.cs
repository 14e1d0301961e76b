// Stand-in for the ASPHost library: runs ASP.NET pages of the web root in an application domain made by the
// framework's System.Web hosting, and writes each page's response to the caller's socket.
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Text;
using System.Web;
using System.Web.Hosting;

namespace ASPHost
{
    public class ASPRuntimeHost
    {
        public string cVirtualPath = "/";
        public string cPhysicalDirectory = "";
        public string cApplicationBase = "";
        /// <summary>';'-separated assemblies that the pages use; copied into the web root's bin folder at Start.</summary>
        public string ShadowCopyAssemblies = "";
        /// <summary>An object handed to the pages (the host application); one that can't cross to their domain by value is handed by reference.</summary>
        public object ParameterData;
        public bool bError;
        public string cErrorMsg = "";

        // The request being handled: set by the caller before ProcessRequestToString.
        private volatile bool mBusy;
        /// <summary>True while a request is being handled (a property: VB can't read a volatile field).</summary>
        public bool busy { get => mBusy; set => mBusy = value; }
        public Socket skt;
        public string action = "GET";
        public string username = "";
        public string remote_ip = "";
        public ArrayList headers = new ArrayList();
        private byte[] post;

        private PageRunner runner;

        public void Start()
        {
            bError = false;
            cErrorMsg = "";
            try
            {
                string bin = Path.Combine(cPhysicalDirectory, "bin");
                Directory.CreateDirectory(bin);
                // The pages' domain loads this runner and the listed assemblies from the web root's bin folder.
                var files = (ShadowCopyAssemblies ?? "").Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
                File.Copy(typeof(PageRunner).Assembly.Location, Path.Combine(bin, "ASPHost.dll"), true);
                // A listed assembly that isn't where the list says is taken from where the host loaded it.
                foreach (var f in files)
                {
                    string src = File.Exists(f) ? f : AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => !a.IsDynamic && a.GetName().Name == Path.GetFileNameWithoutExtension(f))?.Location;
                    if (!string.IsNullOrEmpty(src)) File.Copy(src, Path.Combine(bin, Path.GetFileName(src)), true);
                }
                runner = (PageRunner)ApplicationHost.CreateApplicationHost(typeof(PageRunner), cVirtualPath, cPhysicalDirectory);
                bool byValue = ParameterData == null || ParameterData is MarshalByRefObject || ParameterData.GetType().IsSerializable;
                runner.SetParameterData(byValue ? ParameterData : new HostObject(ParameterData));
            }
            catch (Exception ex)
            {
                bError = true;
                cErrorMsg = "ASP.NET pages can't be hosted here: " + ex.Message;
                runner = null;
            }
        }

        public void Stop()
        {
            try { runner?.Unload(); } catch (Exception) { }
            runner = null;
        }

        /// <summary>The body of the next POST request.</summary>
        public void AddPostBuffer(byte[] data) => post = data;

        /// <summary>Runs the page and sends the response on skt; returns the response body.</summary>
        public string ProcessRequestToString(string page, string query)
        {
            busy = true;
            try
            {
                if (runner == null) throw new InvalidOperationException(cErrorMsg == "" ? "The ASP.NET host is not started." : cErrorMsg);
                var r = runner.Run(page ?? "", query ?? "", action ?? "GET", post, (string[])headers.ToArray(typeof(string)), remote_ip ?? "", username ?? "");
                if (skt != null)
                {
                    var head = new StringBuilder();
                    head.Append("HTTP/1.0 ").Append(r.Status).Append(' ').Append(HttpWorkerRequest.GetStatusDescription(r.Status)).Append("\r\n");
                    foreach (var h in r.Headers) head.Append(h).Append("\r\n");
                    head.Append("Content-Length: ").Append(r.Body.Length).Append("\r\n\r\n");
                    skt.Send(Encoding.ASCII.GetBytes(head.ToString()));
                    skt.Send(r.Body);
                }
                return Encoding.UTF8.GetString(r.Body);
            }
            finally
            {
                post = null;
                busy = false;
            }
        }
    }

    [Serializable]
    public class PageResult
    {
        public int Status = 200;
        public ArrayList Headers = new ArrayList();
        public byte[] Body = new byte[0];
    }

    /// <summary>Lives in the pages' application domain and runs one request at a time.</summary>
    public class PageRunner : MarshalByRefObject
    {
        public override object InitializeLifetimeService() => null;

        /// <summary>The object is the pages' ParameterData; a host object as the first of its interfaces that the pages' domain knows.</summary>
        public void SetParameterData(object data)
        {
            if (data is HostObject host)
            {
                var type = host.Interfaces().Select(n => Type.GetType(n, false)).FirstOrDefault(t => t != null);
                if (type != null) data = new HostObjectProxy(host, type).GetTransparentProxy();
            }
            AppDomain.CurrentDomain.SetData("ParameterData", data);
        }

        public void Unload() => HttpRuntime.UnloadAppDomain();

        public PageResult Run(string page, string query, string verb, byte[] body, string[] headerPairs, string remoteIp, string user)
        {
            var result = new PageResult();
            using (var output = new MemoryStream())
            {
                HttpRuntime.ProcessRequest(new Request(page, query, verb, body, headerPairs, remoteIp, output, result));
                result.Body = output.ToArray();
            }
            return result;
        }

        private class Request : SimpleWorkerRequest
        {
            private readonly string verb;
            private readonly byte[] body;
            private readonly string[] headerPairs;
            private readonly string remoteIp;
            private readonly Stream output;
            private readonly PageResult result;

            public Request(string page, string query, string verb, byte[] body, string[] headerPairs, string remoteIp, Stream output, PageResult result)
                : base(page, query, new StreamWriter(Stream.Null))
            {
                this.verb = verb; this.body = body; this.headerPairs = headerPairs ?? new string[0];
                this.remoteIp = remoteIp; this.output = output; this.result = result;
            }

            public override string GetHttpVerbName() => verb;
            public override string GetRemoteAddress() => string.IsNullOrEmpty(remoteIp) ? base.GetRemoteAddress() : remoteIp;
            public override byte[] GetPreloadedEntityBody() => body;
            public override bool IsEntireEntityBodyIsPreloaded() => body != null;

            private string Header(string name)
            {
                for (int i = 0; i + 1 < headerPairs.Length; i += 2)
                    if (string.Equals(headerPairs[i], name, StringComparison.OrdinalIgnoreCase)) return headerPairs[i + 1];
                return null;
            }

            public override string GetKnownRequestHeader(int index)
            {
                string v = Header(GetKnownRequestHeaderName(index));
                if (v == null && index == HeaderContentLength && body != null) v = body.Length.ToString();
                return v ?? base.GetKnownRequestHeader(index);
            }
            public override string GetUnknownRequestHeader(string name) => Header(name);

            public override void SendStatus(int statusCode, string statusDescription) => result.Status = statusCode;
            public override void SendKnownResponseHeader(int index, string value)
            {
                if (index != HeaderContentLength) result.Headers.Add(GetKnownResponseHeaderName(index) + ": " + value);
            }
            public override void SendUnknownResponseHeader(string name, string value) => result.Headers.Add(name + ": " + value);
            public override void SendResponseFromMemory(byte[] data, int length) => output.Write(data, 0, length);
            public override void FlushResponse(bool finalFlush) { }
        }
    }

    /// <summary>An object of the host's domain that the pages call by reference: each call is made on it there.</summary>
    public class HostObject : MarshalByRefObject
    {
        private readonly object target;

        public HostObject(object target) { this.target = target; }

        public override object InitializeLifetimeService() => null;

        /// <summary>The assembly-qualified names of the object's interfaces.</summary>
        public string[] Interfaces() => target.GetType().GetInterfaces().Select(i => i.AssemblyQualifiedName).ToArray();

        /// <summary>Calls the method of the type (an interface of the object, or object) with these parameter types.</summary>
        public object Call(string type, string method, string[] parameterTypes, object[] args)
        {
            var m = Type.GetType(type, true).GetMethod(method, parameterTypes.Select(p => Type.GetType(p, true)).ToArray());
            try { return m.Invoke(target, args); }
            catch (TargetInvocationException ex) { throw ex.InnerException; }
        }
    }

    /// <summary>The pages' side of a host object: a proxy of one of its interfaces whose calls go to it.</summary>
    internal class HostObjectProxy : RealProxy
    {
        private readonly HostObject host;

        public HostObjectProxy(HostObject host, Type type) : base(type) { this.host = host; }

        public override IMessage Invoke(IMessage msg)
        {
            var call = (IMethodCallMessage)msg;
            try
            {
                var m = (MethodInfo)call.MethodBase;
                var ret = host.Call(m.DeclaringType.AssemblyQualifiedName, m.Name, m.GetParameters().Select(p => p.ParameterType.AssemblyQualifiedName).ToArray(), call.Args);
                return new ReturnMessage(ret, null, 0, call.LogicalCallContext, call);
            }
            catch (Exception ex)
            {
                return new ReturnMessage(ex, call);
            }
        }
    }

    public static class csutils
    {
        /// <summary>Lets the framework's HTTP client accept responses whose headers break the strict rules.</summary>
        public static void SetAllowUnsafeHeaderParsing20()
        {
            var section = Type.GetType("System.Net.Configuration.SettingsSectionInternal, System");
            var instance = section?.GetProperty("Section", BindingFlags.Static | BindingFlags.NonPublic)?.GetValue(null, null);
            section?.GetField("useUnsafeHeaderParsing", BindingFlags.Instance | BindingFlags.NonPublic)?.SetValue(instance, true);
        }
    }
}
