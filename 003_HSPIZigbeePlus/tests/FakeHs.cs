// The host's side of IHsController for the tests, until the server runs: devices, features, their
// properties, status controls and graphics, and INI values, all in memory.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;
using HomeSeer.PluginSdk.Devices.Controls;

namespace HSPI_ZigbeePlus.Tests
{
    public class FakeHs : DispatchProxy
    {
        public readonly Dictionary<int, AbstractHsDevice> Items = new Dictionary<int, AbstractHsDevice>();
        public readonly Dictionary<int, List<StatusControl>> Controls = new Dictionary<int, List<StatusControl>>();
        public readonly Dictionary<string, string> Ini = new Dictionary<string, string>();
        public readonly List<string> Pages = new List<string>();
        private int _nextRef = 100;

        public static FakeHs Create(out IHsController hs)
        {
            hs = Create<IHsController, FakeHs>();
            return (FakeHs)(object)hs;
        }

        public HsDevice Device(int devRef) => Items.TryGetValue(devRef, out var d) ? d as HsDevice : null;
        public HsFeature Feature(int devRef, string name) => Device(devRef)?.Features.FirstOrDefault(f => f.Name == name);
        public IEnumerable<HsDevice> Devices => Items.Values.OfType<HsDevice>();

        protected override object Invoke(MethodInfo method, object[] a)
        {
            lock (Items)
            {
                switch (method.Name)
                {
                    case "GetINISetting": return Ini.TryGetValue($"{a[3]}|{a[0]}|{a[1]}", out var v) ? v : a[2];
                    case "SaveINISetting": Ini[$"{a[3]}|{a[0]}|{a[1]}"] = (string)a[2]; return null;
                    case "RegisterFeaturePage":
                    case "RegisterDeviceIncPage": Pages.Add((string)a[1]); return null;
                    case "Version": return "4.2.0.0";
                    case "GetRefsByInterface":
                        return Items.Values.Where(d => d.Interface == (string)a[0] && (!(bool)a[1] || d is HsDevice)).Select(d => d.Ref).ToList();
                    case "GetDeviceByRef":
                    case "GetDeviceWithFeaturesByRef": return Device((int)a[0]);
                    case "DoesRefExist": return Items.ContainsKey((int)a[0]);
                    case "IsRefDevice": return Device((int)a[0]) != null;
                    case "CreateDevice":
                        var dev = new HsDevice(_nextRef++);
                        foreach (var p in ((NewDeviceData)a[0]).Device) dev.SetPropertyByType(p.Key, p.Value);
                        Items[dev.Ref] = dev;
                        return dev.Ref;
                    case "CreateFeatureForDevice":
                        var feat = new HsFeature(_nextRef++);
                        foreach (var p in ((NewFeatureData)a[0]).Feature) feat.SetPropertyByType(p.Key, p.Value);
                        Items[feat.Ref] = feat;
                        Device(feat.AssociatedDevices.First()).Features.Add(feat);
                        return feat.Ref;
                    case "DeleteDevice":
                        foreach (var f in Device((int)a[0])?.Features ?? new List<HsFeature>()) Items.Remove(f.Ref);
                        return Items.Remove((int)a[0]);
                    case "GetPropertyByRef": // null for an unknown ref, as the server answers
                        if (!Items.TryGetValue((int)a[0], out var item)) return null;
                        return (EProperty)a[1] == EProperty.Value ? item.Value : item.GetPropertyByType((EProperty)a[1]);
                    case "UpdatePropertyByRef": Items[(int)a[0]].SetPropertyByType((EProperty)a[1], a[2]); return null;
                    case "UpdateFeatureValueByRef": Items[(int)a[0]].SetPropertyByType(EProperty.Value, (double)a[1]); return true;
                    case "UpdateFeatureValueStringByRef": Items[(int)a[0]].SetPropertyByType(EProperty.Status, (string)a[1]); return true;
                    case "ClearStatusControlsByRef": Controls[(int)a[0]] = new List<StatusControl>(); return null;
                    case "AddStatusControlToFeature": Controls[(int)a[0]].Add((StatusControl)a[1]); return null;
                }
                return method.ReturnType.IsValueType && method.ReturnType != typeof(void) ? Activator.CreateInstance(method.ReturnType) : null;
            }
        }
    }
}
