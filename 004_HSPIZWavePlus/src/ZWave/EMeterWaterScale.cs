/*
 * Water meter scale codes 0x00 to 0x03, gap-free, CubicMeters first.
 */
namespace HSPI_ZWavePlus.ZWave
{
    public enum EMeterWaterScale
        : byte
    {
        CubicMeters     = 0x00,
        CubicFeet       = 0x01,
        USGallons       = 0x02,
        PulseCount      = 0x03,
    }
}
