/*
 * Heating and cooling meter scale codes; kWh at 0x00 is named.
 */
namespace HSPI_ZWavePlus.ZWave
{
    public enum EMeterHeatingCoolingScale
        : byte
    {
        kWh             = 0x00,
    }
}
