// Stand-in for the plugin SDK: how a device or feature tells what it is (TypeInfo and its enums).
using System;

namespace HomeSeer.PluginSdk.Devices.Identification
{
    public enum EApiType
    {
        NotSpecified = 0,
        Device = 1,
        Feature = 2,
        Plugin = 4,
        Sensor = 5,
        Slc_Controller = 6,
        kAPITypeZWave = 7,
        Niobe_Z_Wave_Device = 8,
    }

    // the host's pages take type 8 for a thermostat and 10 for a media device (AV control)
    public enum EDeviceType
    {
        Generic = 0,
        Unknown = Generic,
        Drape,
        EntryControl,
        Fan,
        Heating,
        Light,
        Lock,
        RemoteControl,
        Thermostat = 8,
        Switch,
        AVControl = 10,
    }

    public enum EFeatureType
    {
        Generic = 0,
        Energy,
        Media,
        Security,
        Thermostat,
        Thermostat_Control = Thermostat,
        Thermostat_Status,
    }

    public enum EThermostatControlFeatureSubType
    {
        Temperature = 0,
        Mode_Set,
        Fan_Mode_Set,
        HeatingSetPoint,
        CoolingSetPoint,
        AutoChangeOverSetPoint,
    }

    public enum EThermostatStatusFeatureSubType
    {
        Temperature = 0,
        Humidity,
        Mode,
        Fan,
        Operating_State,
    }

    public enum EEnergyFeatureSubType
    {
        Watts = 0,
        KWH,
        Volts,
        Amps,
    }

    public enum EMediaFeatureSubType
    {
        Generic = 0,
        Volume,
        Status,
    }

    /// <summary>An API type, a type and a sub-type that together tell what a device or feature is.</summary>
    public class TypeInfo
    {
        public EApiType ApiType { get; set; }
        public int Type { get; set; }
        public int SubType { get; set; }
        public string SubTypeDescription { get; set; } = "";
        public string Summary { get; set; } = "";

        public override bool Equals(object obj)
        {
            return obj is TypeInfo o && o.ApiType == ApiType && o.Type == Type && o.SubType == SubType;
        }

        public override int GetHashCode()
        {
            return ((int)ApiType * 397 ^ Type) * 397 ^ SubType;
        }
    }
}
