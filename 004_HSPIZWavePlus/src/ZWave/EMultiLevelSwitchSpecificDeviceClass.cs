/*
 * Specific device class byte codes for multilevel switches, 0x01 to 0x08 without gaps; zero has no
 * name, so a default value casts unnamed.
 */
namespace HSPI_ZWavePlus.ZWave
{
    public enum EMultiLevelSwitchSpecificDeviceClass
        : byte
    {
        MultilevelPowerSwitch           = 0x01,
        TunableColorSwitch              = 0x02,
        MultipositionMotor              = 0x03,
        MultilevelSceneSwitch           = 0x04,
        MotorControlClassA              = 0x05,
        MotorControlClassB              = 0x06,
        MotorControlClassC              = 0x07,
        FanSwitch                       = 0x08,
    }
}
