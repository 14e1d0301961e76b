/*
 * Meter type codes start at 1, so default 0 names no member.
 */
namespace HSPI_ZWavePlus.ZWave
{
    public enum EMeterType
        : byte
    {
        Electric        = 0x01,
        Gas             = 0x02,
        Water           = 0x03,
        Heating         = 0x04,
        Cooling         = 0x05,
    }
}
