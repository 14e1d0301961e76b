// Stand-in for the plugin SDK: device and feature enums, with the values its callers name.
using System;

namespace HomeSeer.PluginSdk.Devices
{
    /// <summary>The properties of a device or feature, as keys of change sets and of the factories' data.</summary>
    public enum EProperty
    {
        Address = 1,
        AssociatedDevices,
        Code,
        DeviceType,
        Image,
        Interface,
        InterfaceInfo,
        InterfaceInstance,
        LastChange,
        Location,
        Location2,
        Misc,
        Name,
        PlugExtraData,
        Relationship,
        Status,
        StatusControls,
        StatusGraphics,
        UserAccess,
        UserNote,
        Value,
        VoiceCommand,
        Version,
        DisplayPriority,
        FeatureDisplayType,
        DisplayType = FeatureDisplayType,
        DisplayErrorValues,
        FeaturePriorityList,
        CacheStatus,
        AdditionalStatusData,
    }

    /// <summary>Flags stored in a device's or feature's Misc value.</summary>
    [Flags]
    public enum EMiscFlag : uint
    {
        NoLog = 0x1,
        SetDoNotLog = NoLog,
        StatusOnly = 0x2,
        HideFromStatusPage = 0x4,
        ShowValues = 0x8,
        LogOnChangeOnly = 0x10,
        AutoVoiceCommand = 0x20,
        IncludeInPowerfail = 0x40,
    }

    public enum ERelationship
    {
        NotSet = 0,
        Device = 2,
        Standalone = 3,
        Feature = 4,
    }

    public enum EFeatureDisplayType
    {
        Normal = 0,
        Important = 1,
        Graphic = 2,
        Graphical = Graphic,
        ShowSlider = 3,
    }

    public enum EPollResponse
    {
        Unknown = 0,
        Ok = 1,
        Skipped = 2,
        NotFound = 3,
        ErrorGettingStatus = 4,
        Failed = ErrorGettingStatus,
        UnknownError = 5,
    }
}
