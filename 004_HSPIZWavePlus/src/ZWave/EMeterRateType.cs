/*
 * Meter rate type codes; Unknown is 0, matching a default value.
 */
namespace HSPI_ZWavePlus.ZWave
{
    public enum EMeterRateType
        : byte
    {
        Unknown         = 0x00,
        Consumed        = 0x01,
        Produced        = 0x02,
    }
}
