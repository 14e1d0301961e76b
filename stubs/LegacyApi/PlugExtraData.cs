// Stand-in for the legacy plugin API's extra data that a plugin keeps on a device or event: named values
// (keys compared without case) and unnamed values in the order they were added.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace HomeSeerAPI.PlugExtraData
{
    [Serializable, DataContract]
    public class clsPlugExtraData
    {
        [DataMember] private Dictionary<string, object> named = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        [DataMember] private List<object> unNamed = new List<object>();

        [OnDeserialized]
        private void Restore(StreamingContext c)
        {
            // A serializer fills the dictionary without its comparer: keys stay case-insensitive.
            named = new Dictionary<string, object>(named ?? new Dictionary<string, object>(), StringComparer.OrdinalIgnoreCase);
            if (unNamed == null) unNamed = new List<object>();
        }

        /// <summary>Adds a named value; False when the key is empty or already held.</summary>
        public bool AddNamed(string key, object obj)
        {
            if (string.IsNullOrEmpty(key) || named.ContainsKey(key)) return false;
            named[key] = obj;
            return true;
        }

        /// <summary>The value stored under the key, or Nothing.</summary>
        public object GetNamed(string key) =>
            key != null && named.TryGetValue(key, out var v) ? v : null;

        public bool RemoveNamed(string key) => key != null && named.Remove(key);

        public bool ContainsNamed(string key) => key != null && named.ContainsKey(key);

        public string[] GetNamedKeys() => named.Keys.ToArray();

        public int NamedCount() => named.Count;

        public void ClearAllNamed(bool clear) { if (clear) named.Clear(); }

        public void AddUnNamed(object obj) => unNamed.Add(obj);

        public object[] GetAllUnNamed() => unNamed.ToArray();

        public int UnNamedCount() => unNamed.Count;

        public void ClearAllUnNamed(bool clear) { if (clear) unNamed.Clear(); }
    }
}
