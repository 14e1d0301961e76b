/*
 * Alarm sensor type byte codes, with 0xFF standing for any type.
 */
using System;

namespace HSPI_ZWavePlus.ZWave
{
    [Serializable]
    public enum EAlarmSensorType : byte
    {
        GeneralPurpose = 0x00,
        Smoke = 0x01,
        CO = 0x02,
        CO2 = 0x03,
        Heat = 0x04,
        WaterLeak = 0x05,
        Any = 0xFF
    }
}
