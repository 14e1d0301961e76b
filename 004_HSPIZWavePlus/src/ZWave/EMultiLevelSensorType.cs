using System;

namespace HSPI_ZWavePlus.ZWave
{
    /// <summary>
    /// The codes run 1 to 0x37 with no gaps. There is no member for 0, so the default value is
    /// undefined.
    /// </summary>
    [Serializable]
    public enum EMultiLevelSensorType
        : byte
    {
        Air_Temperature             = 0x01,
        General_Purpose             = 0x02,
        Luminance                   = 0x03,
        Power                       = 0x04,
        Relative_Humidity           = 0x05,
        Velocity                    = 0x06,
        Direction                   = 0x07,
        Atmospheric_Pressure        = 0x08,
        Barometric_Pressure         = 0x09,
        Solar_Radiation             = 0x0A,
        Dew_Point                   = 0x0B,
        Rain_Rate                   = 0x0C,
        Tide_Level                  = 0x0D,
        Weight                      = 0x0E,
        Voltage                     = 0x0F,
        Current                     = 0x10,
        CO2_Level                   = 0x11,
        Air_Flow                    = 0x12,
        Tank_Capacity               = 0x13,
        Distance                    = 0x14,
        Angle_Position              = 0x15,
        Rotation                    = 0x16,
        Water_Temperature           = 0x17,
        Soil_Temperature            = 0x18,
        Seismic_Intensity           = 0x19,
        Seismic_Magnitude           = 0x1A,
        Ultraviolet                 = 0x1B,
        Electrical_Resistivity      = 0x1C,
        Electrical_Conductivity     = 0x1D,
        Loudness                    = 0x1E,
        Moisture                    = 0x1F,
        Frequency                   = 0x20,
        Time                        = 0x21,
        Target_Temperature          = 0x22,
        /// <summary>
        /// From here on, the trailing comments give the unit each sensor reports in.
        /// </summary>
        Particulate_Matter_2_5      = 0x23,         // in micrograms / m3, Unit type: 47
        Formaldehyde_CH2O_Level     = 0x24,         // in percent (%), Unit type: 48
        Radon_Concentration         = 0x25,         // in picocuries per liter (pCi/L), Unit type: 48
        Methane_Density_CH4         = 0x26,         // in parts per million (ppm), Unit type: 48
        Volatile_Organic_Compound   = 0x27,         // in parts per million (ppm), Unit type: 48
        Carbon_Monoxide_CO_Level    = 0x28,         // in parts per million (ppm), Unit type: 48
        Soil_Humidity               = 0x29,         // in percent (%), Unit type: 48
        Soil_Reactivity             = 0x2A,         // Soil reactivity, units here on out are pH, Unit type: 48
        Soil_Salinity               = 0x2B,         // in moles/m3 (mol/m3), Unit type: 48
        Heart_Rate                  = 0x2C,         // Beats per minute (bpm), Unit type: 49
        Blood_Pressure              = 0x2D,         // Millimetres of Mercury (mmHg), Unit type: 49
        Muscle_Mass                 = 0x2E,         // Muscle Mass, unit: kg, Unit Type: 1: Kcal
        Fat_Mass                    = 0x2F,         // Fat Mass, unit: kg, Unit Type: 1: Kcal
        Bone_Mass                   = 0x30,         // Bone Mass, unit: kg, Unit Type: 1: Kcal
        Total_Body_Water            = 0x31,         // Total Body Water(TBW), unit: kg, Unit Type: 1: Kcal
        Basic_Metabolic_Rate        = 0x32,         // Basic Metabolic Rate(BMR) level, unit: Kcal[High Accuracy: 3 decimal], Unit Type: 1: Kcal
        /// <summary>
        /// In the trailing comment, "1000,000" uses a comma as a thousands separator.
        /// </summary>
        Body_Mass_Index             = 0x33,         // The Body Mass Index (BMI), unit: (kg / m 2) 0 kg/m2 - 1000,000 kg/m2
        Acceleration_X_Axis         = 0x34,         // The acceleration of the device along the X axis, unit: m/s2
        Acceleration_Y_Axis         = 0x35,         // The acceleration of the device along the Y axis, unit: m/s2
        Acceleration_Z_Axis         = 0x36,         // The acceleration of the device along the Z axis, unit: m/s2
        Smoke_Density               = 0x37,         // e.g. kg/m3, Unit type: 48
    }
}
