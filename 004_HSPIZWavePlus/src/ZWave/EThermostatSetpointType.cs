/*
 * Thermostat setpoint type codes as bytes; 0x03 to 0x06 are absent, so the list jumps from Cooling
 * to Furnace and such bytes cast without a name.
 */
using System;

namespace HSPI_ZWavePlus.ZWave
{
    [Serializable]
    public enum EThermostatSetpointType
        : byte
    {
        Heating                         = 0x01,
        Cooling                         = 0x02,
        /// <summary>
        /// After the gap, codes run without breaks from 0x07 to 0x0D.
        /// </summary>
        Furnace                         = 0x07,
        Dry_Air                         = 0x08,
        Moist_Air                       = 0x09,
        Auto_Changeover                 = 0x0A,
        Energy_Save_Heating             = 0x0B,
        Energy_Save_Cooling             = 0x0C,
        Away_Heating                    = 0x0D,
    }
}
