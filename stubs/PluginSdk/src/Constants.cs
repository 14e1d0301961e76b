// Stand-in for the plugin SDK: constants, logging, system and energy types.
using System;
using System.Collections.Generic;

namespace HomeSeer.PluginSdk.Constants
{
    /// <summary>Host events a plugin can ask for; the numbers are the legacy API's, which the host passes them on to.</summary>
    [Flags]
    public enum HSEvent
    {
        LOG = 0x1,
        STRING_CHANGE = 0x4,
        CONFIG_CHANGE = 0x80,
        SETUP_CHANGE = 0x100,
        VALUE_CHANGE = 0x400,
        DEVICE_STATUS_CHANGE = 0x800,
        GENERIC = 0x8000,
        VALUE_CHANGE_BATCH = 0x10000,
        BACKUP_CHANGE = 0x20000,
    }

    public enum editions
    {
        Standard = 0,
        standard = Standard,
        Professional = 1,
        proSuper = 2,
    }

    public enum enumEnergyDirection
    {
        Consumed = 0,
        Produced = 1,
    }

    public enum enumEnergyDevice
    {
        Consumer = 1,
        Producer = 2,
        Both = 3,
    }
}

namespace HomeSeer.PluginSdk.Logging
{
    public enum ELogType
    {
        Trace = 0,
        Debug = 1,
        Info = 2,
        Warning = 3,
        Error = 4,
    }
}

namespace HomeSeer.PluginSdk.Systems
{
    /// <summary>What a CONFIG_CHANGE event is about.</summary>
    public enum EConfigChangeTarget
    {
        Device = 0,
        Event = 1,
        EventGroup = 2,
    }

    /// <summary>What happened to it; the spellings that callers use for one meaning share a value.</summary>
    public enum EConfigChangeAction
    {
        Add = 1,
        Added = Add,
        Created = Add,
        DeviceAdded = Add,
        Delete = 2,
        Deleted = Delete,
        Change = 3,
        Changed = Change,
        Modify = Change,
        Modified = Change,
        ConfigChange = Change,
        DeviceEdit = Change,
        FeatureEdit = Change,
    }
}

namespace HomeSeer.PluginSdk.Energy
{
    using HomeSeer.PluginSdk.Constants;

    /// <summary>An amount of energy a feature used or made between two times.</summary>
    public class EnergyData
    {
        public int dvRef { get; set; }
        public double Amount { get; set; }
        public DateTime Amount_Start { get; set; }
        public DateTime Amount_End { get; set; }
        public enumEnergyDirection Direction { get; set; }
        public double Rate { get; set; }

        public EnergyData()
        {
        }

        public EnergyData(enumEnergyDirection direction)
        {
            Direction = direction;
        }
    }

    /// <summary>A named calculation over a feature's energy data.</summary>
    public class EnergyCalcData
    {
        public int dvRef { get; set; }
        public string Name { get; set; } = "";
        public TimeSpan Range { get; set; }
        public TimeSpan StartBack { get; set; }
        public bool RoundToEvenDay { get; set; }
        public double Amount { get; set; }
        public double Cost { get; set; }
    }

    /// <summary>A saved energy graph: which features over which span.</summary>
    public class EnergyGraphData
    {
        public int ID { get; set; }
        public string Name { get; set; } = "";
        public string dvRefs { get; set; } = "";
        public DateTime StartTime { get; set; }
        public DateTime EndTime { get; set; }
        public int Interval { get; set; }
        public Dictionary<string, string> Options { get; set; } = new Dictionary<string, string>();
    }
}
