/*
 * Connection kinds; Unknown is 0, so default values read as Unknown.
 */
namespace HSPI_ZWavePlus.ZWave
{
    public enum EInterfaceConnectionType
    {
        Unknown,

        SerialPort,

        Network,

        ZNet,

        Internal,
    }
}
