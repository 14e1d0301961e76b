// Stand-in for the ZWaveJS.NET client library: the data types of the Z-Wave JS server protocol that the Z-Wave plugin reads and sends.
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ZWaveJS.NET.Enums;

namespace ZWaveJS.NET
{
    /// <summary>Outcome of one server command: success, error code and message, and the command's result.</summary>
    public class CMDResult
    {
        public bool Success { get; internal set; }
        public string Message { get; internal set; }
        public string ErrorCode { get; internal set; }
        public object ResultPayload { get; internal set; }
        public Type PayloadType { get; internal set; }

        internal static CMDResult Ok(object payload = null)
        {
            return new CMDResult { Success = true, ResultPayload = payload, PayloadType = payload?.GetType() };
        }

        internal static CMDResult Fail(string code, string message)
        {
            return new CMDResult { Success = false, ErrorCode = code, Message = message };
        }
    }

    /// <summary>A result whose payload has a known type.</summary>
    public class CMDResult<T> : CMDResult
    {
        public new T ResultPayload => base.ResultPayload is T t ? t : default(T);
    }

    public class ValueID
    {
        public int commandClass { get; set; }
        public string commandClassName { get; set; }
        public int endpoint { get; set; }
        public object property { get; set; }
        public string propertyName { get; set; }
        public object propertyKey { get; set; }
        public string propertyKeyName { get; set; }

        internal JObject ToJson()
        {
            var o = new JObject { ["commandClass"] = commandClass, ["endpoint"] = endpoint, ["property"] = JToken.FromObject(property ?? "") };
            if (propertyKey != null) o["propertyKey"] = JToken.FromObject(propertyKey);
            return o;
        }
    }

    public class ValueMetadata
    {
        public string type { get; set; }
        public bool readable { get; set; }
        public bool writeable { get; set; }
        public string label { get; set; }
        public string description { get; set; }
        public string unit { get; set; }
        public int? min { get; set; }
        public int? max { get; set; }
        public int? minLength { get; set; }
        public int? maxLength { get; set; }
        public int? steps { get; set; }
        [JsonProperty("default")]
        public object @default { get; set; }
        public int? valueSize { get; set; }
        public int? format { get; set; }
        public bool? allowManualEntry { get; set; }
        public bool? isAdvanced { get; set; }
        public Dictionary<string, string> states { get; set; }
        public Dictionary<string, object> ccSpecific { get; set; }
    }

    public class ValueAddedArgs : ValueID
    {
        public object newValue { get; set; }
    }

    public class ValueUpdatedArgs : ValueID
    {
        public object newValue { get; set; }
        public object prevValue { get; set; }
    }

    public class ValueNotificationArgs : ValueID
    {
        public object value { get; set; }
    }

    public class MetadataUpdatedArgs : ValueID
    {
        public ValueMetadata metadata { get; set; }
    }

    public class InclusionResultArgs
    {
        public bool lowSecurity { get; set; }
    }

    public class NodeInterviewFailedEventArgs
    {
        public string errorMessage { get; set; }
        public bool isFinal { get; set; }
        public int attempt { get; set; }
        public int maxAttempts { get; set; }
    }

    public class NodeFirmwareUpdateProgressArgs
    {
        public double progress { get; set; }
    }

    public class NodeFirmwareUpdateResultArgs
    {
        public NodeFirmwareUpdateStatus status { get; set; }
        public bool success { get; set; }
        public int? waitTime { get; set; }
        public bool reInterview { get; set; }
    }

    /// <summary>Progress of a route rebuild, node ids by state.</summary>
    public class RebuildRoutesProgressArgs
    {
        public int[] HealedNodes { get; internal set; } = new int[0];
        public int[] PendingNodes { get; internal set; } = new int[0];
        public int[] SkippedNodes { get; internal set; } = new int[0];
        public int[] FailedNodes { get; internal set; } = new int[0];

        internal static T From<T>(JObject progress) where T : RebuildRoutesProgressArgs, new()
        {
            var args = new T();
            var by = new Dictionary<string, List<int>>();
            foreach (var p in progress ?? new JObject())
            {
                var state = p.Value.ToString();
                if (!by.ContainsKey(state)) by[state] = new List<int>();
                by[state].Add(Convert.ToInt32(p.Key));
            }
            int[] Get(string s) => by.ContainsKey(s) ? by[s].ToArray() : new int[0];
            args.HealedNodes = Get("done");
            args.PendingNodes = Get("pending");
            args.SkippedNodes = Get("skipped");
            args.FailedNodes = Get("failed");
            return args;
        }
    }

    public class RebuildRoutesDoneArgs : RebuildRoutesProgressArgs
    {
    }

    public class RebuildRoutesOptions
    {
        public bool includeSleeping { get; set; }
    }

    public class InclusionGrant
    {
        public SecurityClass[] securityClasses { get; set; }
        public bool clientSideAuth { get; set; }
    }

    public class InclusionUserCallbacks
    {
        public Func<InclusionGrant, InclusionGrant> grantSecurityClasses { get; set; }
        public Func<string, string> validateDSKAndEnterPIN { get; set; }
        public Action abort { get; set; }
    }

    public class InclusionOptions
    {
        public InclusionStrategy strategy { get; set; }
        public bool? forceSecurity { get; set; }
        public InclusionUserCallbacks userCallbacks { get; set; }
    }

    public class SmartStartProvisioningEntry
    {
        public string dsk { get; set; }
        public SecurityClass[] securityClasses { get; set; }
        public Protocols protocol { get; set; }
        public ProvisioningEntryStatus status { get; set; }

        public SmartStartProvisioningEntry(string dsk, SecurityClass[] securityClasses, Protocols protocol, ProvisioningEntryStatus status)
        {
            this.dsk = dsk;
            this.securityClasses = securityClasses;
            this.protocol = protocol;
            this.status = status;
        }
    }

    public class AssociationAddress
    {
        public int nodeId { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public int? endpoint { get; set; }
    }

    public class AssociationGroup
    {
        public int maxNodes { get; set; }
        public string label { get; set; }
    }

    public class FirmwareUpdate
    {
        public string filename { get; set; }
        public byte[] file { get; set; }

        public static FirmwareUpdate Create(string path)
        {
            return new FirmwareUpdate { filename = System.IO.Path.GetFileName(path), file = System.IO.File.ReadAllBytes(path) };
        }
    }

    public class DeviceClassEntry
    {
        public int key { get; set; }
        public string label { get; set; }
    }

    public class DeviceClass
    {
        public DeviceClassEntry basic { get; set; }
        public DeviceClassEntry generic { get; set; }
        public DeviceClassEntry specific { get; set; }
    }

    public class DeviceConfig
    {
        public string manufacturer { get; set; }
        public string label { get; set; }
        public string description { get; set; }
    }

    public class CommandClass
    {
        [JsonConstructor]
        internal CommandClass() { }
        [JsonProperty] public int id { get; internal set; }
        [JsonProperty] public string name { get; internal set; }
        [JsonProperty] public int version { get; internal set; }
    }

    public class Endpoint
    {
        public int nodeId { get; set; }
        public int index { get; set; }
        public DeviceClass deviceClass { get; set; }
        public CommandClass[] commandClasses { get; set; }
    }
}
