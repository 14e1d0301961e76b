/*
 * Binary sensor type byte codes, numbered 0 to 13, plus 0xFF for any type.
 */
using System;
namespace HSPI_ZWavePlus.ZWave
{
    [Serializable]
    public enum EBinarySensorType : byte
    {
        /// <summary>
        /// Value 0 is the member named Reserved, not a sensor type.
        /// </summary>
        Reserved = 0,
        General = 1,
        Smoke = 2,
        CO = 3,
        CO2 = 4,
        Heat = 5,
        Water = 6,
        Freeze = 7,
        Tamper = 8,
        Aux = 9,
        Door_Window = 10,
        Tilt = 11,
        Motion = 12,
        Glass_Break = 13,
        Any = 0xFF
    }
}
