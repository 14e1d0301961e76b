// Stand-in for the plugin SDK: what the host calls on a plugin (over HSCF), and the plugin's status.
using System.Collections.Generic;
using HomeSeer.PluginSdk.Constants;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Events;
using Newtonsoft.Json;

namespace HomeSeer.PluginSdk
{
    public enum EPluginStatus
    {
        Ok = 0,
        Info = 1,
        Warning = 2,
        Critical = 3,
        Fatal = 4,
    }

    /// <summary>How a plugin is doing; a higher Status is worse.</summary>
    public class PluginStatus
    {
        [JsonProperty] public EPluginStatus Status { get; private set; }
        [JsonProperty] public string StatusText { get; private set; } = "";

        [JsonConstructor]
        private PluginStatus()
        {
        }

        private PluginStatus(EPluginStatus status, string text)
        {
            Status = status;
            StatusText = text ?? "";
        }

        public static PluginStatus Ok() => new PluginStatus(EPluginStatus.Ok, "");
        public static PluginStatus Info(string message) => new PluginStatus(EPluginStatus.Info, message);
        /// <summary>
        /// This stub builds only the Ok, Info and Critical statuses, while the SDK's PluginStatus
        /// also has Warning and Fatal factory methods; here a Warning or Fatal status can only come
        /// from JSON.
        /// </summary>
        public static PluginStatus Critical(string message) => new PluginStatus(EPluginStatus.Critical, message);

        public override string ToString() => Status + (StatusText.Length > 0 ? ": " + StatusText : "");
    }

    /// <summary>What the host calls on a plugin.</summary>
    public interface IPlugin
    {
        string Id { get; }
        string Name { get; }
        int AccessLevel { get; }
        bool HasSettings { get; }
        bool SupportsConfigDevice { get; }
        bool SupportsConfigFeature { get; }
        bool SupportsConfigDeviceAll { get; }

        /// <summary>Starts the plugin once it is registered; false when it failed to start.</summary>
        bool InitIO();
        void ShutdownIO();
        PluginStatus OnStatusCheck();

        string GetJuiSettingsPages();
        bool SaveJuiSettingsPages(string jsonString);
        string GetJuiDeviceConfigPage(int deviceRef);
        bool SaveJuiDeviceConfigPage(string pageContent, int deviceRef);
        string PostBackProc(string page, string data, string user, int userRights);

        void HsEvent(HSEvent eventType, object[] @params);
        void SetIOMulti(List<ControlEvent> controlEvents);
        EPollResponse UpdateStatusNow(int devOrFeatRef);

        object PluginFunction(string procName, object[] @params);
        object PluginPropertyGet(string propName);
        void PluginPropertySet(string propName, object value);

        int ActionCount();
        string GetActionNameByNumber(int actionNumber);
        string ActionBuildUI(TrigActInfo actInfo);
        TrigActInfo ActionProcessPostUI(Dictionary<string, string> postData, TrigActInfo actInfo);
        string ActionFormatUI(TrigActInfo actInfo);
        bool ActionConfigured(TrigActInfo actInfo);
        bool ActionReferencesDevice(TrigActInfo actInfo, int devOrFeatRef);
        bool HandleAction(TrigActInfo actInfo);
    }
}
