/*
 * Electric meter scale codes as bytes, 0x00 to 0x08 with no gaps; kWh is 0, the default value.
 */
namespace HSPI_ZWavePlus.ZWave
{
    public enum EMeterElectricScale
        : byte
    {
        kWh             = 0x00,
        kVAh            = 0x01,
        W               = 0x02,
        PulseCount      = 0x03,
        V               = 0x04,
        A               = 0x05,
        PowerFactor     = 0x06,
        kVar            = 0x07,
        kVarh           = 0x08,
    }
}
