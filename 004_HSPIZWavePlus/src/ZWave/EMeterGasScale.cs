/*
 * Gas meter scale codes; 0x02 is unlisted, so it casts unnamed.
 */
namespace HSPI_ZWavePlus.ZWave
{
    public enum EMeterGasScale
        : byte
    {
        CubicMeters     = 0x00,
        CubicFeet       = 0x01,
        PulseCount      = 0x03,
    }
}
