/*
 * Lets Newtonsoft read ExposeBase and its subclasses. It loads the object, parses "type" into
 * EExposeType, creates the matching class and fills it from the same JSON. It only reads; writing
 * is left to the serializer's default handling.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Zigbee2MqttNet.Models.Devices.Exposes
{
    /// <summary>
    /// Reads an expose into the class its "type" names; types without a class of their own (list)
    /// become a plain ExposeGeneric. An unknown type throws.
    /// </summary>
    public class ExposeJsonConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return typeof(ExposeBase).IsAssignableFrom(objectType);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            if (reader.TokenType == JsonToken.Null) return null;
            JObject obj = JObject.Load(reader);
            // The parse ignores case, so "binary" and "LIGHT" both parse. A "type" that is missing
            // or unknown makes Enum.Parse throw.
            EExposeType type = (EExposeType)Enum.Parse(typeof(EExposeType), obj.Value<string>("type"), true);
            ExposeBase expose;
            switch (type)
            {
                case EExposeType.Binary: expose = new ExposeBinary(); break;
                case EExposeType.Numeric: expose = new ExposeNumeric(); break;
                case EExposeType.Enum: expose = new ExposeEnum(); break;
                case EExposeType.Text: expose = new ExposeText(); break;
                case EExposeType.Composite: expose = new ExposeComposite(); break;
                case EExposeType.List: expose = new ExposeGeneric(); break;
                // Covers Light, Switch, Fan, Cover, Lock and Climate. Their upper-case names and
                // Thermostat share the same values.
                default: expose = new ExposeSpecific(); break;
            }
            // Type is JsonIgnore on ExposeBase, so Populate would not set it; it is set by hand
            // here.
            expose.Type = type;
            serializer.Populate(obj.CreateReader(), expose);
            return expose;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Because CanWrite is false, the serializer never calls WriteJson and writes exposes with
        /// its default contract.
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
