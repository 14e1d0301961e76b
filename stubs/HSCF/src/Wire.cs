// Stand-in for the HSCF remote-call library: the wire format (length-prefixed JSON frames, Newtonsoft).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;

namespace HSCF.Communication.Scs.Communication
{
    /// <summary>The connection is closed or broke before an answer came.</summary>
    public class CommunicationException : Exception
    {
        public CommunicationException(string message) : base(message) { }
        public CommunicationException(string message, Exception inner) : base(message, inner) { }
    }

    /// <summary>The called member threw on the other side; its message comes back.</summary>
    public class ScsRemoteException : Exception
    {
        public ScsRemoteException(string message) : base(message) { }
    }

    public enum CommunicationStates
    {
        Connected,
        Disconnected
    }

    /// <summary>One frame: a call, its result, its error, or a ping.</summary>
    internal class WireMessage
    {
        public string Kind { get; set; }
        public long Id { get; set; }
        public string Interface { get; set; }
        public string Method { get; set; }
        public string[] Signature { get; set; }
        public JToken[] Args { get; set; }
        public JToken Result { get; set; }
        public string Error { get; set; }
    }

    /// <summary>JSON settings and framing shared by both ends.</summary>
    internal static class Wire
    {
        public const string Call = "call", Result = "result", Error = "error", Ping = "ping";
        private const int MaxFrame = 256 * 1024 * 1024;

        public static readonly JsonSerializerSettings Settings = new JsonSerializerSettings
        {
            TypeNameHandling = TypeNameHandling.Auto,
            SerializationBinder = new PortableBinder(),
            ContractResolver = new ObjectSlotResolver(),
            ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
            DateParseHandling = DateParseHandling.None,
            MetadataPropertyHandling = MetadataPropertyHandling.ReadAhead,
        };

        public static readonly JsonSerializer Serializer = JsonSerializer.Create(Settings);

        private static readonly JsonSerializerSettings FrameSettings = new JsonSerializerSettings
        {
            DateParseHandling = DateParseHandling.None,
            NullValueHandling = NullValueHandling.Ignore,
        };

        /// <summary>Serialises a value as its declared type; values in object slots carry their type.</summary>
        public static JToken ToToken(object value, Type declared)
        {
            if (value == null) return JValue.CreateNull();
            if (declared == typeof(object)) return ObjectSlotConverter.Wrap(value, Serializer);
            using (var w = new JTokenWriter())
            {
                Serializer.Serialize(w, value, declared);
                return w.Token;
            }
        }

        public static object FromToken(JToken token, Type declared)
        {
            if (token == null || token.Type == JTokenType.Null) return declared.IsValueType && Nullable.GetUnderlyingType(declared) == null ? Activator.CreateInstance(declared) : null;
            if (declared == typeof(object)) return ObjectSlotConverter.Unwrap(token, Serializer);
            using (var r = token.CreateReader())
                return Serializer.Deserialize(r, declared);
        }

        /// <summary>A short, runtime-independent name of a parameter type, to tell overloads apart.</summary>
        public static string SigName(Type t)
        {
            if (t.IsByRef) t = t.GetElementType();
            if (t.IsArray) return SigName(t.GetElementType()) + "[]";
            if (t.IsGenericType)
                return t.Name + "[" + string.Join(",", t.GetGenericArguments().Select(SigName)) + "]";
            return t.Name;
        }

        public static void WriteFrame(Stream s, WireMessage msg)
        {
            var bytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(msg, FrameSettings));
            var head = new byte[] { (byte)(bytes.Length >> 24), (byte)(bytes.Length >> 16), (byte)(bytes.Length >> 8), (byte)bytes.Length };
            lock (s)
            {
                s.Write(head, 0, 4);
                s.Write(bytes, 0, bytes.Length);
                s.Flush();
            }
        }

        /// <summary>Returns null at the end of the stream.</summary>
        public static WireMessage ReadFrame(Stream s)
        {
            var head = ReadExactly(s, 4);
            if (head == null) return null;
            int len = (head[0] << 24) | (head[1] << 16) | (head[2] << 8) | head[3];
            if (len < 0 || len > MaxFrame) throw new CommunicationException("Bad frame length " + len);
            var body = ReadExactly(s, len);
            if (body == null) return null;
            return JsonConvert.DeserializeObject<WireMessage>(Encoding.UTF8.GetString(body), FrameSettings);
        }

        private static byte[] ReadExactly(Stream s, int n)
        {
            var buf = new byte[n];
            int got = 0;
            while (got < n)
            {
                int r = s.Read(buf, got, n - got);
                if (r <= 0) return null;
                got += r;
            }
            return buf;
        }
    }

    /// <summary>
    /// Writes type names without assemblies (generic arguments too) and finds them by name among the
    /// loaded assemblies: framework types live in other assemblies on Mono and on .NET, and the shared
    /// types in whichever assembly each end loaded.
    /// </summary>
    internal class PortableBinder : ISerializationBinder
    {
        private static readonly Assembly[] Framework =
        {
            typeof(object).Assembly, typeof(Uri).Assembly, typeof(Enumerable).Assembly, typeof(HashSet<>).Assembly
        };

        private static readonly System.Collections.Concurrent.ConcurrentDictionary<string, Type> Cache =
            new System.Collections.Concurrent.ConcurrentDictionary<string, Type>();

        public static string NameOf(Type t)
        {
            if (t.IsArray) return NameOf(t.GetElementType()) + "[" + new string(',', t.GetArrayRank() - 1) + "]";
            if (t.IsGenericType && !t.IsGenericTypeDefinition)
                return t.GetGenericTypeDefinition().FullName + "[" + string.Join(",", t.GetGenericArguments().Select(a => "[" + NameOf(a) + "]")) + "]";
            return t.FullName;
        }

        public void BindToName(Type serializedType, out string assemblyName, out string typeName)
        {
            assemblyName = null;
            typeName = NameOf(serializedType);
        }

        public Type BindToType(string assemblyName, string typeName)
        {
            var t = Cache.GetOrAdd(typeName, n => Type.GetType(n, an => null, FindType, false));
            if (t == null)
            {
                Cache.TryRemove(typeName, out _);
                throw new JsonSerializationException("Unknown type " + typeName);
            }
            return t;
        }

        private static Type FindType(Assembly asm, string name, bool ignoreCase)
        {
            foreach (var a in Framework.Concat(AppDomain.CurrentDomain.GetAssemblies()))
            {
                Type t = null;
                try { t = a.GetType(name, false, ignoreCase); } catch { }
                if (t != null) return t;
            }
            return null;
        }
    }

    /// <summary>Gives every property, list item and dictionary value declared as object the slot converter.</summary>
    internal class ObjectSlotResolver : DefaultContractResolver
    {
        private static readonly ObjectSlotConverter Slot = new ObjectSlotConverter();

        protected override JsonProperty CreateProperty(MemberInfo member, MemberSerialization memberSerialization)
        {
            var p = base.CreateProperty(member, memberSerialization);
            if (p.PropertyType == typeof(object) && p.Converter == null) p.Converter = Slot;
            return p;
        }

        protected override JsonDictionaryContract CreateDictionaryContract(Type objectType)
        {
            var c = base.CreateDictionaryContract(objectType);
            if (c.DictionaryValueType == typeof(object)) c.ItemConverter = Slot;
            return c;
        }

        protected override JsonArrayContract CreateArrayContract(Type objectType)
        {
            var c = base.CreateArrayContract(objectType);
            if (c.CollectionItemType == typeof(object)) c.ItemConverter = Slot;
            return c;
        }
    }

    /// <summary>
    /// A value in an object slot keeps its type across the wire: objects get "$type" (TypeNameHandling),
    /// and numbers, enums and other simple values are written as {"$type":..., "$value":...}.
    /// </summary>
    internal class ObjectSlotConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType) => objectType == typeof(object);

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            Wrap(value, serializer).WriteTo(writer);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            return Unwrap(JToken.ReadFrom(reader), serializer);
        }

        public static JToken Wrap(object value, JsonSerializer serializer)
        {
            if (value == null) return JValue.CreateNull();
            var t = value.GetType();
            if (t == typeof(string) || t == typeof(bool) || t == typeof(long) || t == typeof(double))
                return new JValue(value);
            if (t.IsPrimitive || t.IsEnum || t == typeof(decimal) || t == typeof(DateTime) || t == typeof(TimeSpan) || t == typeof(Guid) || t == typeof(DateTimeOffset))
            {
                return new JObject { ["$type"] = PortableBinder.NameOf(t), ["$value"] = JToken.FromObject(value) };
            }
            using (var w = new JTokenWriter())
            {
                serializer.Serialize(w, value, typeof(object));
                return w.Token;
            }
        }

        public static object Unwrap(JToken token, JsonSerializer serializer)
        {
            if (token is JObject o && o["$type"] != null && o["$value"] != null && o.Count == 2)
            {
                var t = serializer.SerializationBinder.BindToType(null, (string)o["$type"]);
                return o["$value"].ToObject(t, serializer);
            }
            if (token is JValue v) return v.Value;
            using (var r = token.CreateReader())
                return serializer.Deserialize(r, typeof(object));
        }
    }
}
