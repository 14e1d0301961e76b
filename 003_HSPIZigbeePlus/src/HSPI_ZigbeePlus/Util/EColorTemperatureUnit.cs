namespace HSPI_ZigbeePlus.Util
{
    /// <summary>
    /// Values are 0 for Kelvin and 1 for Mired.
    /// </summary>
    public enum EColorTemperatureUnit : int
    {
        /// <summary>
        /// Color temperature is in degrees kelvin
        /// </summary>
        Kelvin,
        /// <summary>
        /// Color temperature is in mireds
        /// </summary>
        Mired
    }
}
