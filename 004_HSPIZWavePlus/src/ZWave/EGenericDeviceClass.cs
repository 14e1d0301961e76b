/*
 * Generic device class codes stored as single bytes, so a byte read in can be cast straight to a
 * member. The codes are sparse: a byte with no listed value, such as 0x0A or 0x14, still casts
 * without error but has no name and prints as its number.
 */
namespace HSPI_ZWavePlus.ZWave
{
    public enum EGenericDeviceClass
        : byte
    {
        RemoteController            = 0x01,
        StaticController            = 0x02,
        AVControlPoint              = 0x03,
        Display                     = 0x04,
        NetworkExtender             = 0x05,
        Appliance                   = 0x06,
        NotificationSensor          = 0x07,
        Thermostat                  = 0x08,
        WindowCovering              = 0x09,

        /// <summary>
        /// Codes jump from WindowCovering at 0x09 to 0x0F, leaving 0x0A to 0x0E unnamed.
        /// </summary>
        RepeaterSlave               = 0x0F,
        BinarySwitch                = 0x10,
        MultilevelSwitch            = 0x11,
        RemoteSwitch                = 0x12,
        ToggleSwitch                = 0x13,

        ZIPNode                     = 0x15,
        Ventilation                 = 0x16,
        SecurityPanel               = 0x17,
        WallController              = 0x18,

        BinarySensor                = 0x20,
        MultilevelSensor            = 0x21,

        PulseMeter                  = 0x30,

        Meter                       = 0x31,
        EntryControl                = 0x40,

        SemiInteroperable           = 0x50,

        AlarmSensor                 = 0xA1,

        /// <summary>
        /// The byte base type caps every code at 0xFF, so this is the highest possible member.
        /// </summary>
        NonInteroperable            = 0xFF,
    }
}
