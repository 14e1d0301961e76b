/*
 * Models the part of the bridge configuration read from bridge info, plus a read-only converter
 * that builds it. The converter loads the whole JSON object once and turns its "availability"
 * entry into AvailabilityEnabled. It then lets the serializer fill the mapped properties from a
 * fresh reader over the same object. CanWrite switches writing off, so the converter only takes
 * part in reading.
 */
using System;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace Zigbee2MqttNet.Models
{
    public class BridgeConfig
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "frontend", Required = Newtonsoft.Json.Required.Default)]
        public FrontendConfig Frontend { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "advanced", Required = Newtonsoft.Json.Required.Default)]
        public AdvancedConfig Advanced { get; set; }
        /// <summary>
        /// Has no JSON mapping; only BridgeConfigJsonConverter sets it, and it stays false when
        /// "availability" is missing or null.
        /// </summary>
        public bool AvailabilityEnabled { get; set; }
    }

    public class FrontendConfig
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "port", Required = Newtonsoft.Json.Required.Default)]
        public int Port { get; set; }

        [Newtonsoft.Json.JsonProperty(PropertyName = "package", Required = Newtonsoft.Json.Required.Default)]
        public string Package { get; set; }
    }

    public class AdvancedConfig
    {
        [Newtonsoft.Json.JsonProperty(PropertyName = "last_seen", Required = Newtonsoft.Json.Required.Default)]
        public string LastSeen { get; set; }
    }

    /// <summary>
    /// Converter class from JSON Document to BridgeConfig object
    /// </summary>
    public class BridgeConfigJsonConverter : Newtonsoft.Json.JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(BridgeConfig);
        }

        public override object ReadJson(Newtonsoft.Json.JsonReader reader, Type objectType, object existingValue, Newtonsoft.Json.JsonSerializer serializer)
        {
            // Loading consumes the reader, which is why Populate below reads from
            // obj.CreateReader() and not from the original reader.
            Newtonsoft.Json.Linq.JObject obj = Newtonsoft.Json.Linq.JObject.Load(reader);
            BridgeConfig bc = new BridgeConfig();
            if (obj.ContainsKey("availability"))
            {
                // A boolean is taken as is, so "availability": false gives false; any other
                // non-null value, such as an object of settings, counts as enabled.
                if (obj["availability"] != null && obj["availability"].Type == Newtonsoft.Json.Linq.JTokenType.Boolean)
                {
                    bc.AvailabilityEnabled = obj["availability"].Value<bool>();
                }
                else if (obj["availability"] != null && obj["availability"].Type != Newtonsoft.Json.Linq.JTokenType.Null)
                {
                    bc.AvailabilityEnabled = true;
                }
            }
            serializer.Populate(obj.CreateReader(), bc);
            return bc;
        }

        public override void WriteJson(Newtonsoft.Json.JsonWriter writer, object value, Newtonsoft.Json.JsonSerializer serializer)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Returning false tells Json.NET not to use this converter when writing, so the serializer
        /// never reaches WriteJson.
        /// </summary>
        public override bool CanWrite
        {
            get
            {
                return false;
            }
        }
    }
}
