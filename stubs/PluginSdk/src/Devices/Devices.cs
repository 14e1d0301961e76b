// Stand-in for the plugin SDK: devices, features, their extra data, and the factories that describe new ones for the host.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;
using Newtonsoft.Json;

namespace HomeSeer.PluginSdk.Devices
{
    /// <summary>Named and unnamed strings a plugin keeps on a device or feature.</summary>
    public class PlugExtraData
    {
        [JsonProperty] private readonly Dictionary<string, string> _named = new Dictionary<string, string>();
        [JsonProperty] private readonly List<string> _unNamed = new List<string>();

        public int NamedCount => _named.Count;
        public int UnNamedCount => _unNamed.Count;
        public List<string> NamedKeys => _named.Keys.ToList();
        public List<string> UnNamed => _unNamed.ToList();

        /// <summary>False when the key is already there.</summary>
        public bool AddNamed(string key, string value)
        {
            if (key == null) throw new ArgumentNullException(nameof(key));
            if (_named.ContainsKey(key)) return false;
            _named[key] = value;
            return true;
        }

        public void AddUnNamed(string value) => _unNamed.Add(value);
        public bool ContainsNamed(string key) => key != null && _named.ContainsKey(key);
        public string GetNamed(string key) => key != null && _named.TryGetValue(key, out var v) ? v : null;
        public bool RemoveNamed(string key) => key != null && _named.Remove(key);

        public string this[string key]
        {
            get => _named.TryGetValue(key, out var v) ? v : throw new KeyNotFoundException(key);
            set => _named[key] = value;
        }
    }

    /// <summary>
    /// What devices and features share. Setting a property also records it in Changes, which the
    /// host applies; values that came from the host start with no changes.
    /// </summary>
    public abstract class AbstractHsDevice
    {
        [JsonProperty] protected Dictionary<EProperty, object> Cache = new Dictionary<EProperty, object>();

        [JsonIgnore] public Dictionary<EProperty, object> Changes { get; } = new Dictionary<EProperty, object>();

        [JsonProperty] public int Ref { get; set; }

        protected T Get<T>(EProperty p, T fallback = default(T))
        {
            if (Changes.TryGetValue(p, out var c) && c is T tc) return tc;
            return Cache.TryGetValue(p, out var v) && v is T t ? t : fallback;
        }

        protected void Set(EProperty p, object value)
        {
            Changes[p] = value;
        }

        public object GetPropertyByType(EProperty p)
        {
            if (Changes.TryGetValue(p, out var c)) return c;
            return Cache.TryGetValue(p, out var v) ? v : null;
        }

        /// <summary>Sets a property as the host holds it (not a change).</summary>
        public void SetPropertyByType(EProperty p, object value)
        {
            Cache[p] = value;
        }

        public void RevertChanges() => Changes.Clear();

        [OnDeserialized]
        private void Deserialized(StreamingContext context) => Changes.Clear();

        [JsonIgnore] public string Name { get => Get(EProperty.Name, ""); set => Set(EProperty.Name, value); }
        [JsonIgnore] public string Location { get => Get(EProperty.Location, ""); set => Set(EProperty.Location, value); }
        [JsonIgnore] public string Location2 { get => Get(EProperty.Location2, ""); set => Set(EProperty.Location2, value); }
        [JsonIgnore] public string Address { get => Get(EProperty.Address, ""); set => Set(EProperty.Address, value); }
        [JsonIgnore] public string Code { get => Get(EProperty.Code, ""); set => Set(EProperty.Code, value); }
        [JsonIgnore] public string Interface { get => Get(EProperty.Interface, ""); set => Set(EProperty.Interface, value); }
        [JsonIgnore] public string Image { get => Get(EProperty.Image, ""); set => Set(EProperty.Image, value); }
        [JsonIgnore] public string UserNote { get => Get(EProperty.UserNote, ""); set => Set(EProperty.UserNote, value); }
        [JsonIgnore] public string UserAccess { get => Get(EProperty.UserAccess, ""); set => Set(EProperty.UserAccess, value); }
        [JsonIgnore] public string VoiceCommand { get => Get(EProperty.VoiceCommand, ""); set => Set(EProperty.VoiceCommand, value); }
        [JsonIgnore] public string Status { get => Get(EProperty.Status, ""); set => Set(EProperty.Status, value); }
        [JsonIgnore] public double Value { get => Convert.ToDouble(GetPropertyByType(EProperty.Value) ?? 0d); set => Set(EProperty.Value, value); }
        [JsonIgnore] public double Version { get => Convert.ToDouble(GetPropertyByType(EProperty.Version) ?? 0d); set => Set(EProperty.Version, value); }
        [JsonIgnore] public uint Misc { get => Convert.ToUInt32(GetPropertyByType(EProperty.Misc) ?? 0u); set => Set(EProperty.Misc, value); }
        [JsonIgnore] public DateTime LastChange { get => Get(EProperty.LastChange, DateTime.MinValue); set => Set(EProperty.LastChange, value); }
        [JsonIgnore] public ERelationship Relationship { get => Get(EProperty.Relationship, ERelationship.NotSet); set => Set(EProperty.Relationship, value); }
        [JsonIgnore] public TypeInfo TypeInfo { get => Get<TypeInfo>(EProperty.DeviceType) ?? new TypeInfo(); set => Set(EProperty.DeviceType, value); }
        [JsonIgnore] public PlugExtraData PlugExtraData { get => Get<PlugExtraData>(EProperty.PlugExtraData) ?? new PlugExtraData(); set => Set(EProperty.PlugExtraData, value); }
        [JsonIgnore] public HashSet<int> AssociatedDevices { get => Get<HashSet<int>>(EProperty.AssociatedDevices) ?? new HashSet<int>(); set => Set(EProperty.AssociatedDevices, value); }

        public void RemoveMiscFlag(EMiscFlag flag) => Misc = Misc & ~(uint)flag;
    }

    /// <summary>A device: the root that holds features.</summary>
    public class HsDevice : AbstractHsDevice
    {
        [JsonProperty] public List<HsFeature> Features { get; set; } = new List<HsFeature>();
        [JsonProperty] public List<int> FeatureDisplayPriority { get; set; } = new List<int>();

        public HsDevice()
        {
        }

        public HsDevice(int deviceRef)
        {
            Ref = deviceRef;
        }

        public HsFeature GetFeatureByRef(int featRef) => Features.FirstOrDefault(f => f.Ref == featRef);
    }

    /// <summary>A feature of a device, with a value and its status graphics and controls.</summary>
    public class HsFeature : AbstractHsDevice
    {
        public HsFeature()
        {
        }

        public HsFeature(int featureRef)
        {
            Ref = featureRef;
        }

        [JsonIgnore] public int DisplayPriority { get => Convert.ToInt32(GetPropertyByType(EProperty.DisplayPriority) ?? 0); set => Set(EProperty.DisplayPriority, value); }
        [JsonIgnore] public EFeatureDisplayType DisplayType { get => Get(EProperty.FeatureDisplayType, EFeatureDisplayType.Normal); set => Set(EProperty.FeatureDisplayType, value); }
        [JsonIgnore] public StatusControlCollection StatusControls { get => Get<StatusControlCollection>(EProperty.StatusControls) ?? new StatusControlCollection(); set => Set(EProperty.StatusControls, value); }
        [JsonIgnore] public StatusGraphicCollection StatusGraphics { get => Get<StatusGraphicCollection>(EProperty.StatusGraphics) ?? new StatusGraphicCollection(); set => Set(EProperty.StatusGraphics, value); }

        [JsonIgnore] public List<string> AdditionalStatusData { get => Get<List<string>>(EProperty.AdditionalStatusData) ?? new List<string>(); set => Set(EProperty.AdditionalStatusData, value); }

        public bool HasControlForUse(EControlUse use) => StatusControls.Any(c => c.ControlUse == use);

        public StatusControl GetFirstControlForUse(EControlUse use) =>
            StatusControls.FirstOrDefault(c => c.ControlUse == use) ?? throw new KeyNotFoundException($"Feature {Ref} has no control for {use}.");

        public string GetExtraData(string key) => PlugExtraData.ContainsNamed(key) ? PlugExtraData.GetNamed(key) : null;
    }

    /// <summary>A new device and its features, as DeviceFactory prepares them for the host's CreateDevice.</summary>
    public class NewDeviceData
    {
        public Dictionary<EProperty, object> Device { get; set; } = new Dictionary<EProperty, object>();
        public List<Dictionary<EProperty, object>> FeatureData { get; set; } = new List<Dictionary<EProperty, object>>();
    }

    /// <summary>A new feature, as FeatureFactory prepares it for the host's CreateFeatureForDevice.</summary>
    public class NewFeatureData
    {
        public Dictionary<EProperty, object> Feature { get; set; } = new Dictionary<EProperty, object>();
    }

    /// <summary>Builds the description of a new device.</summary>
    public class DeviceFactory
    {
        private readonly Dictionary<EProperty, object> _device = new Dictionary<EProperty, object>();
        private readonly List<FeatureFactory> _features = new List<FeatureFactory>();

        public static DeviceFactory CreateDevice(string pluginId)
        {
            if (pluginId == null) throw new ArgumentNullException(nameof(pluginId));
            var f = new DeviceFactory();
            f._device[EProperty.Interface] = pluginId;
            f._device[EProperty.InterfaceInstance] = "";
            f._device[EProperty.Relationship] = ERelationship.Device;
            f._device[EProperty.Name] = "";
            f._device[EProperty.Location] = "";
            f._device[EProperty.Location2] = "";
            f._device[EProperty.Misc] = (uint)0;
            f._device[EProperty.DeviceType] = new TypeInfo { ApiType = EApiType.Device };
            return f;
        }

        public DeviceFactory WithName(string name) { _device[EProperty.Name] = name ?? ""; return this; }
        public DeviceFactory WithLocation(string location) { _device[EProperty.Location] = location ?? ""; return this; }
        public DeviceFactory WithLocation2(string location2) { _device[EProperty.Location2] = location2 ?? ""; return this; }
        public DeviceFactory WithAddress(string address) { _device[EProperty.Address] = address ?? ""; return this; }
        public DeviceFactory WithExtraData(PlugExtraData extraData) { _device[EProperty.PlugExtraData] = extraData; return this; }

        public DeviceFactory WithMiscFlags(params EMiscFlag[] flags)
        {
            _device[EProperty.Misc] = flags.Aggregate(Convert.ToUInt32(_device[EProperty.Misc]), (m, f) => m | (uint)f);
            return this;
        }

        public DeviceFactory AsType(EDeviceType type, int subType = 0)
        {
            _device[EProperty.DeviceType] = new TypeInfo { ApiType = EApiType.Device, Type = (int)type, SubType = subType };
            return this;
        }

        public DeviceFactory WithFeature(FeatureFactory feature) { _features.Add(feature); return this; }

        public NewDeviceData PrepareForHs()
        {
            return new NewDeviceData
            {
                Device = new Dictionary<EProperty, object>(_device),
                FeatureData = _features.Select(f => new Dictionary<EProperty, object>(f.Data)).ToList(),
            };
        }
    }

    /// <summary>Builds the description of a new feature of a device.</summary>
    public class FeatureFactory
    {
        internal readonly Dictionary<EProperty, object> Data = new Dictionary<EProperty, object>();

        /// <summary>A feature to be added to the device devRef.</summary>
        public static FeatureFactory CreateFeature(string pluginId, int devRef)
        {
            var f = CreateFeature(pluginId);
            f.Data[EProperty.AssociatedDevices] = new HashSet<int> { devRef };
            return f;
        }

        /// <summary>A feature to go with a new device (DeviceFactory.WithFeature).</summary>
        public static FeatureFactory CreateFeature(string pluginId)
        {
            if (pluginId == null) throw new ArgumentNullException(nameof(pluginId));
            var f = new FeatureFactory();
            f.Data[EProperty.Interface] = pluginId;
            f.Data[EProperty.InterfaceInstance] = "";
            f.Data[EProperty.Relationship] = ERelationship.Feature;
            f.Data[EProperty.Name] = "";
            f.Data[EProperty.Location] = "";
            f.Data[EProperty.Location2] = "";
            f.Data[EProperty.Misc] = (uint)0;
            f.Data[EProperty.Value] = 0d;
            f.Data[EProperty.DeviceType] = new TypeInfo { ApiType = EApiType.Feature };
            f.Data[EProperty.StatusControls] = new StatusControlCollection();
            f.Data[EProperty.StatusGraphics] = new StatusGraphicCollection();
            return f;
        }

        public FeatureFactory WithName(string name) { Data[EProperty.Name] = name ?? ""; return this; }
        public FeatureFactory WithLocation(string location) { Data[EProperty.Location] = location ?? ""; return this; }
        public FeatureFactory WithLocation2(string location2) { Data[EProperty.Location2] = location2 ?? ""; return this; }
        public FeatureFactory WithAddress(string address) { Data[EProperty.Address] = address ?? ""; return this; }
        public FeatureFactory WithExtraData(PlugExtraData extraData) { Data[EProperty.PlugExtraData] = extraData; return this; }
        public FeatureFactory WithDefaultValue(double value) { Data[EProperty.Value] = value; return this; }

        public FeatureFactory WithMiscFlags(params EMiscFlag[] flags)
        {
            Data[EProperty.Misc] = flags.Aggregate(Convert.ToUInt32(Data[EProperty.Misc]), (m, f) => m | (uint)f);
            return this;
        }

        public FeatureFactory AsType(EFeatureType type, int subType = 0)
        {
            Data[EProperty.DeviceType] = new TypeInfo { ApiType = EApiType.Feature, Type = (int)type, SubType = subType };
            return this;
        }

        public FeatureFactory AddGraphic(StatusGraphic graphic)
        {
            ((StatusGraphicCollection)Data[EProperty.StatusGraphics]).Add(graphic);
            return this;
        }

        public FeatureFactory AddControl(StatusControl control)
        {
            ((StatusControlCollection)Data[EProperty.StatusControls]).Add(control);
            return this;
        }

        /// <summary>A button for the value, with its label, place and use.</summary>
        public FeatureFactory AddButton(double targetValue, string targetLabel, Controls.ControlLocation location = null, EControlUse targetControlUse = EControlUse.NotSpecified)
        {
            return AddControl(new StatusControl(EControlType.Button) { TargetValue = targetValue, Label = targetLabel ?? "", Location = location ?? new Controls.ControlLocation(), ControlUse = targetControlUse });
        }

        /// <summary>The image shown for the value, with its status text.</summary>
        public FeatureFactory AddGraphicForValue(string imagePath, double targetValue, string statusText = "")
        {
            return AddGraphic(new StatusGraphic(imagePath, targetValue, statusText));
        }

        public NewFeatureData PrepareForHs()
        {
            return new NewFeatureData { Feature = new Dictionary<EProperty, object>(Data) };
        }
    }
}
