// Stand-in for the plugin SDK: the base of a plugin process; Connect joins it to the host over HSCF.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Threading;
using HomeSeer.Jui.Views;
using HomeSeer.PluginSdk.Constants;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Events;
using HSCF.Communication.Scs.Communication.EndPoints.Tcp;
using HSCF.Communication.ScsServices.Client;

namespace HomeSeer.PluginSdk
{
    public abstract class AbstractPlugin : IPlugin, ActionTypeCollection.IActionTypeListener
    {
        public const string DefaultHost = "127.0.0.1";
        public const int DefaultPort = 10400;

        private readonly ManualResetEventSlim _ended = new ManualResetEventSlim();
        private IScsServiceClient<IHsController> _client;

        /// <summary>The host, once Connect has joined it.</summary>
        protected IHsController HomeSeerSystem { get; private set; }

        public abstract string Id { get; }
        public abstract string Name { get; }
        public virtual int AccessLevel => 1;
        public virtual bool HasSettings => Settings != null && Settings.Count > 0;
        public virtual bool SupportsConfigDevice => false;
        public virtual bool SupportsConfigFeature => false;
        public virtual bool SupportsConfigDeviceAll => false;

        /// <summary>The INI file of the plugin's settings.</summary>
        protected virtual string SettingsFileName => Id + ".ini";

        /// <summary>The instance name from the command line (instance="..."); empty for the only instance.</summary>
        protected string InstanceName { get; private set; } = "";

        protected SettingsCollection Settings { get; set; } = new SettingsCollection();
        protected PluginStatus Status { get; set; } = PluginStatus.Ok();
        /// <summary>
        /// The stub keeps only action types. The SDK's base class also keeps trigger types.
        /// </summary>
        protected ActionTypeCollection ActionTypes { get; }

        protected AbstractPlugin()
        {
            ActionTypes = new ActionTypeCollection(this);
        }

        protected abstract void Initialize();
        protected abstract void OnShutdown();
        protected virtual void OnSettingsLoad() { }
        protected virtual void OnSettingPageSave(Page pageDelta) { }
        protected virtual bool OnSettingChange(string pageId, AbstractView currentView, AbstractView changedView) => true;
        protected virtual bool OnDeviceConfigChange(Page deviceConfigPage, int deviceRef) => false;
        protected virtual void BeforeReturnStatus() { }

        /// <summary>
        /// Connects to the host (args: server=ip, port=n, instance=name; default 127.0.0.1:10400), registers
        /// this plugin, serves the host's calls, and returns when the connection ends.
        /// </summary>
        public void Connect(string[] args)
        {
            var host = DefaultHost;
            var port = DefaultPort;
            foreach (var a in args ?? new string[0])
            {
                var cut = a.IndexOf('=');
                if (cut < 0) continue;
                var key = a.Substring(0, cut).Trim().ToLowerInvariant();
                var value = a.Substring(cut + 1).Trim().Trim('"');
                if (key == "server") host = value;
                else if (key == "port") port = int.Parse(value, CultureInfo.InvariantCulture);
                else if (key == "instance") InstanceName = value;
            }
            try
            {
                _client = ScsServiceClientBuilder.CreateClient<IHsController>(new ScsTcpEndPoint(host, port), this);
                _client.Disconnected += (s, e) => _ended.Set();
                _client.Connect();
                HomeSeerSystem = _client.ServiceProxy;
                // The host answers False even when it took the plugin; a refusal ends the connection.
                HomeSeerSystem.RegisterPlugin(Id, InstanceName);
            }
            catch (Exception ex)
            {
                Console.WriteLine($"Cannot connect to the host at {host}:{port}: {ex.Message}");
                _client?.Disconnect();
                return;
            }
            _ended.Wait();
        }

        /// <summary>Ends the connection, so Connect returns.</summary>
        protected void Disconnect()
        {
            _client?.Disconnect();
            _ended.Set();
        }

        public bool InitIO()
        {
            try
            {
                Initialize();
                OnSettingsLoad();
                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine($"{Name}: error while starting: {ex.Message}");
                return false;
            }
        }

        public void ShutdownIO()
        {
            try
            {
                OnShutdown();
            }
            finally
            {
                // Let the answer to this call go out before the connection closes.
                ThreadPool.QueueUserWorkItem(_ => { Thread.Sleep(200); Disconnect(); });
            }
        }

        public PluginStatus OnStatusCheck()
        {
            BeforeReturnStatus();
            return Status;
        }

        public string GetJuiSettingsPages()
        {
            OnSettingsLoad();
            return (Settings ?? new SettingsCollection()).ToJsonString();
        }

        /// <summary>Takes a collection of pages holding the changed views; each accepted change is kept.</summary>
        public bool SaveJuiSettingsPages(string jsonString)
        {
            var changes = SettingsCollection.FromJsonString(jsonString);
            foreach (var page in changes)
            {
                var accepted = Page.Factory.CreateSettingPage(page.Id, page.Name);
                foreach (var changed in page.Views)
                {
                    var current = Settings != null && Settings.ContainsPageId(page.Id) ? Settings[page.Id].GetViewById(changed.Id) : null;
                    if (!OnSettingChange(page.Id, current, changed)) continue;
                    accepted.AddView(changed);
                    if (current != null) current.UpdateValue(changed.GetStringValue());
                }
                OnSettingPageSave(accepted);
            }
            return true;
        }

        public virtual string GetJuiDeviceConfigPage(int deviceRef) => "";

        public bool SaveJuiDeviceConfigPage(string pageContent, int deviceRef)
        {
            return OnDeviceConfigChange(Page.FromJsonString(pageContent), deviceRef);
        }

        public virtual string PostBackProc(string page, string data, string user, int userRights) => "";
        public virtual void HsEvent(HSEvent eventType, object[] @params) { }
        public virtual void SetIOMulti(List<ControlEvent> controlEvents) { }
        public virtual EPollResponse UpdateStatusNow(int devOrFeatRef) => EPollResponse.NotFound;

        /// <summary>Calls a public method of the plugin by name (from other plugins and scripts, through the host).</summary>
        public virtual object PluginFunction(string procName, object[] @params)
        {
            var args = @params ?? new object[0];
            var method = GetType().GetMethods(BindingFlags.Public | BindingFlags.Instance)
                .FirstOrDefault(m => m.Name == procName && m.GetParameters().Length == args.Length);
            if (method == null) throw new MissingMethodException(GetType().Name, procName);
            var pars = method.GetParameters();
            var converted = args.Select((a, i) => a == null || pars[i].ParameterType.IsInstanceOfType(a)
                ? a
                : Convert.ChangeType(a, pars[i].ParameterType, CultureInfo.InvariantCulture)).ToArray();
            try
            {
                return method.Invoke(this, converted);
            }
            catch (TargetInvocationException tie) when (tie.InnerException != null)
            {
                throw tie.InnerException;
            }
        }

        public virtual object PluginPropertyGet(string propName)
        {
            var p = GetType().GetProperty(propName, BindingFlags.Public | BindingFlags.Instance) ?? throw new MissingMemberException(GetType().Name, propName);
            return p.GetValue(this);
        }

        public virtual void PluginPropertySet(string propName, object value)
        {
            var p = GetType().GetProperty(propName, BindingFlags.Public | BindingFlags.Instance) ?? throw new MissingMemberException(GetType().Name, propName);
            p.SetValue(this, value == null ? null : Convert.ChangeType(value, p.PropertyType, CultureInfo.InvariantCulture));
        }

        public int ActionCount() => ActionTypes.Count;

        public string GetActionNameByNumber(int actionNumber) => ActionTypes.GetName(actionNumber);

        public string ActionBuildUI(TrigActInfo actInfo) => ActionTypes.GetObjectFromActInfo(actInfo).ToHtml();

        /// <summary>Applies the posted view values and gives back the action info with the new data.</summary>
        public TrigActInfo ActionProcessPostUI(Dictionary<string, string> postData, TrigActInfo actInfo)
        {
            var action = ActionTypes.GetObjectFromActInfo(actInfo);
            action.ProcessPostUi(postData ?? new Dictionary<string, string>());
            return new TrigActInfo { evRef = actInfo.evRef, UID = actInfo.UID, TANumber = actInfo.TANumber, SubTANumber = actInfo.SubTANumber, DataIn = action.Data };
        }

        public string ActionFormatUI(TrigActInfo actInfo) => ActionTypes.GetObjectFromActInfo(actInfo).GetPrettyString();

        public bool ActionConfigured(TrigActInfo actInfo) => ActionTypes.GetObjectFromActInfo(actInfo).IsFullyConfigured();

        public bool ActionReferencesDevice(TrigActInfo actInfo, int devOrFeatRef) => ActionTypes.GetObjectFromActInfo(actInfo).ReferencesDeviceOrFeature(devOrFeatRef);

        public bool HandleAction(TrigActInfo actInfo) => ActionTypes.GetObjectFromActInfo(actInfo).OnRunAction();
    }
}
