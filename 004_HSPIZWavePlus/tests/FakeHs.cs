/*
 * Implements IHsController for the tests as a DispatchProxy. Every call on the proxy lands in
 * Invoke, which dispatches on the method name alone and reads the arguments by position. State
 * lives in public concurrent collections the tests inspect directly: INI sections keyed by file
 * and section, devices and features by ref, per-feature control counts and raised generic events.
 * Devices and features are linked both ways through AssociatedDevices, which FeaturesOf and
 * DeleteDevice depend on. Calls not handled return true for bool, the default for other value
 * types and null otherwise.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using HomeSeer.PluginSdk;
using HomeSeer.PluginSdk.Devices;

namespace HSPI_ZWavePlus.Tests
{
    /// <summary>
    /// Stands in for the host (IHsController) in the tests: INI files, devices and features in
    /// memory, with the members the plugin calls; every other member returns its default.
    /// </summary>
    public class FakeHs : DispatchProxy
    {
        /// <summary>
        /// Keys are the lower-cased file name, a bar and the section name. File names therefore
        /// match in any case, but section names do not.
        /// </summary>
        public readonly ConcurrentDictionary<string, Dictionary<string, string>> Ini = new ConcurrentDictionary<string, Dictionary<string, string>>();
        public readonly ConcurrentDictionary<int, AbstractHsDevice> Items = new ConcurrentDictionary<int, AbstractHsDevice>();
        /// <summary>
        /// Counts the status controls added per feature ref. Clearing removes the entry instead of
        /// setting it to 0.
        /// </summary>
        public readonly ConcurrentDictionary<int, int> Controls = new ConcurrentDictionary<int, int>();
        public readonly ConcurrentQueue<string> GenericEvents = new ConcurrentQueue<string>();
        /// <summary>
        /// Refs come from Interlocked.Increment, so the first item created gets 101, and devices
        /// and features share one sequence.
        /// </summary>
        private int _nextRef = 100;

        public static IHsController Create(out FakeHs fake)
        {
            // DispatchProxy.Create builds a subclass of FakeHs that implements the interface;
            // casting through object reaches that same instance as FakeHs.
            var hs = DispatchProxy.Create<IHsController, FakeHs>();
            fake = (FakeHs)(object)hs;
            return hs;
        }

        public Dictionary<string, string> Section(string file, string section)
        {
            // Creates an empty section on first access, so reading an unknown section gives an
            // empty dictionary rather than failing.
            return Ini.GetOrAdd(file.ToLowerInvariant() + "|" + section, _ => new Dictionary<string, string>());
        }

        public IEnumerable<HsDevice> Devices => Items.Values.OfType<HsDevice>();

        public IEnumerable<HsFeature> FeaturesOf(int devRef) =>
            Items.Values.OfType<HsFeature>().Where(f => f.AssociatedDevices.Contains(devRef));

        protected override object Invoke(MethodInfo m, object[] a)
        {
            switch (m.Name)
            {
                case "GetINISetting":
                    // Arguments are (section, key, default, file), and the default is returned
                    // when the key is absent. The inner dictionaries are plain Dictionary, hence
                    // the lock.
                    lock (Ini) { return Section((string)a[3], (string)a[0]).TryGetValue((string)a[1], out var v) ? v : (string)a[2]; }
                case "SaveINISetting":
                    lock (Ini) { Section((string)a[3], (string)a[0])[(string)a[1]] = (string)a[2]; }
                    return null;
                case "GetIniSection":
                    // Returns a copy, so the caller cannot change the stored section.
                    lock (Ini) { return new Dictionary<string, string>(Section((string)a[1], (string)a[0])); }
                case "ClearIniSection":
                    lock (Ini) { Section((string)a[1], (string)a[0]).Clear(); }
                    return null;
                case "GetRefsByInterface":
                    return Devices.Where(d => d.Interface == (string)a[0]).Select(d => d.Ref).ToList();
                case "IsRefDevice":
                    return Items.TryGetValue((int)a[0], out var i1) && i1 is HsDevice;
                case "DoesRefExist":
                    return Items.ContainsKey((int)a[0]);
                case "GetDeviceWithFeaturesByRef":
                    {
                        if (!Items.TryGetValue((int)a[0], out var i) || !(i is HsDevice d)) return null;
                        // Features is rebuilt from the reverse links on each call, so features
                        // added since the last call are included.
                        d.Features = FeaturesOf(d.Ref).ToList();
                        return d;
                    }
                case "GetFeatureByRef":
                    return Items.TryGetValue((int)a[0], out var i2) ? i2 as HsFeature : null;
                case "GetPropertyByRef":
                    return Items.TryGetValue((int)a[0], out var i3) ? i3.GetPropertyByType((EProperty)a[1]) : null;
                case "UpdatePropertyByRef":
                    if (Items.TryGetValue((int)a[0], out var i4)) i4.SetPropertyByType((EProperty)a[1], a[2]);
                    return null;
                case "UpdateFeatureValueByRef":
                    if (Items.TryGetValue((int)a[0], out var i5)) i5.SetPropertyByType(EProperty.Value, Convert.ToDouble(a[1]));
                    return true;
                case "UpdateFeatureValueStringByRef":
                    if (Items.TryGetValue((int)a[0], out var i6)) i6.SetPropertyByType(EProperty.Status, a[1]);
                    return true;
                case "CreateDevice":
                    {
                        var data = (NewDeviceData)a[0];
                        var dev = new HsDevice(System.Threading.Interlocked.Increment(ref _nextRef));
                        foreach (var p in data.Device) dev.SetPropertyByType(p.Key, p.Value);
                        dev.SetPropertyByType(EProperty.AssociatedDevices, new HashSet<int>());
                        // The device is stored before its features are added, so AddFeature finds
                        // it and records each feature's ref in the device's AssociatedDevices.
                        Items[dev.Ref] = dev;
                        foreach (var fd in data.FeatureData)
                        {
                            fd[EProperty.AssociatedDevices] = new HashSet<int> { dev.Ref };
                            AddFeature(fd);
                        }
                        return dev.Ref;
                    }
                case "CreateFeatureForDevice":
                    // Here the parent links come from the feature data itself, unlike
                    // CreateDevice, which sets them.
                    return AddFeature(((NewFeatureData)a[0]).Feature);
                case "DeleteDevice":
                    {
                        var r = (int)a[0];
                        // Features are removed first because FeaturesOf finds them through their
                        // link to the device being removed.
                        foreach (var f in FeaturesOf(r).ToList()) Items.TryRemove(f.Ref, out _);
                        return Items.TryRemove(r, out _);
                    }
                case "AddStatusControlToFeature":
                    Controls.AddOrUpdate((int)a[0], 1, (k, n) => n + 1);
                    return true;
                case "ClearStatusControlsByRef":
                    Controls.TryRemove((int)a[0], out _);
                    return null;
                case "RaiseGenericEventCB":
                    GenericEvents.Enqueue((string)a[0]);
                    return null;
                case "GetEventNameByRef":
                    return "Event " + a[0];
            }
            // Fallback for unhandled members: true for bool, so success checks pass. For example,
            // an int method returns 0 and a string method returns null.
            var t = m.ReturnType;
            if (t == typeof(bool)) return true;
            return t.IsValueType && t != typeof(void) ? Activator.CreateInstance(t) : null;
        }

        private int AddFeature(Dictionary<EProperty, object> data)
        {
            var feat = new HsFeature(System.Threading.Interlocked.Increment(ref _nextRef));
            foreach (var p in data) feat.SetPropertyByType(p.Key, p.Value);
            Items[feat.Ref] = feat;
            // Records the feature's ref on each parent already stored; a parent not yet in Items
            // gets no back link.
            foreach (var parent in feat.AssociatedDevices)
            {
                if (Items.TryGetValue(parent, out var dev)) dev.AssociatedDevices.Add(feat.Ref);
            }
            return feat.Ref;
        }
    }
}
