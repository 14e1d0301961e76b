using System.Collections.Generic;
using Newtonsoft.Json;

namespace Zigbee2MqttNet.Models.Devices.Exposes
{
    /// <summary>
    /// Expose types of the bridge's device definitions; the specific types (light, switch, ...)
    /// group generic features. Some types have more than one name of the same value.
    /// </summary>
    public enum EExposeType
    {
        Binary, Numeric, Enum, Text, Composite, List,
        Light, Switch, Fan, Cover, Lock, Climate,
        LIGHT = Light, SWITCH = Switch, FAN = Fan, COVER = Cover, LOCK = Lock, CLIMATE = Climate,
        Thermostat = Climate,
    }

    /// <summary>
    /// One entry of a definition's exposes or options; ExposeJsonConverter picks the class by "type".
    /// </summary>
    public abstract class ExposeBase
    {
        [JsonIgnore]
        public EExposeType Type { get; set; }
    }

    /// <summary>
    /// A single property of a device. Access is the bridge's bit mask: 1 published in the state,
    /// 2 settable, 4 readable with a get request.
    /// </summary>
    public class ExposeGeneric : ExposeBase
    {
        [JsonProperty(PropertyName = "name", Required = Required.Default)]
        public string Name { get; set; }

        [JsonProperty(PropertyName = "property", Required = Required.Default)]
        public string Property { get; set; }

        [JsonProperty(PropertyName = "access", Required = Required.Default)]
        public int Access { get; set; }

        public bool IsPublished() { return (Access & 1) != 0; }
        public bool IsWritable() { return (Access & 2) != 0; }
        public bool IsReadable() { return (Access & 4) != 0; }
    }

    /// <summary>
    /// A light, switch, lock, fan, cover or climate expose with its features.
    /// </summary>
    public class ExposeSpecific : ExposeBase
    {
        [JsonProperty(PropertyName = "features", Required = Required.Default)]
        public List<ExposeGeneric> Features { get; set; }
    }

    /// <summary>
    /// The values may be strings ("ON") or booleans.
    /// </summary>
    public class ExposeBinary : ExposeGeneric
    {
        [JsonProperty(PropertyName = "value_on", Required = Required.Default)]
        public object ValueOn { get; set; }

        [JsonProperty(PropertyName = "value_off", Required = Required.Default)]
        public object ValueOff { get; set; }

        [JsonProperty(PropertyName = "value_toggle", Required = Required.Default)]
        public object ValueToggle { get; set; }
    }

    public class ExposeEnum : ExposeGeneric
    {
        [JsonProperty(PropertyName = "values", Required = Required.Default)]
        public List<string> Values { get; set; }
    }

    public class ExposeNumeric : ExposeGeneric
    {
        [JsonProperty(PropertyName = "value_min", Required = Required.Default)]
        public double? ValueMin { get; set; }

        [JsonProperty(PropertyName = "value_max", Required = Required.Default)]
        public double? ValueMax { get; set; }

        [JsonProperty(PropertyName = "value_step", Required = Required.Default)]
        public double? ValueStep { get; set; }

        [JsonProperty(PropertyName = "unit", Required = Required.Default)]
        public string Unit { get; set; }
    }

    public class ExposeText : ExposeGeneric
    {
    }

    /// <summary>
    /// A property whose value is an object of sub-properties, such as "color" with "x" and "y".
    /// </summary>
    public class ExposeComposite : ExposeGeneric
    {
        [JsonProperty(PropertyName = "features", Required = Required.Default)]
        public List<ExposeGeneric> Features { get; set; }
    }
}
