// Stand-in for the ZWaveJS.NET client library: the enums of the Z-Wave JS server protocol, spelled as the Z-Wave plugin spells them.
namespace ZWaveJS.NET.Enums
{
    public enum SecurityClass
    {
        S2_Unauthenticated = 0,
        S2_Authenticated = 1,
        S2_AccessControl = 2,
        S0_Legacy = 7
    }

    public enum InclusionStrategy
    {
        Default = 0,
        SmartStart = 1,
        Insecure = 2,
        SecurityS0 = 3,
        SecurityS2 = 4
    }

    public enum ExclusionStrategy
    {
        ExcludeOnly = 0,
        DisableProvisioningEntry = 1,
        Unprovision = 2
    }

    public enum Protocols
    {
        ZWave = 0,
        ZWaveLongRange = 1
    }

    public enum ProvisioningEntryStatus
    {
        Active = 0,
        Inactive = 1
    }

    public enum NodeStatus
    {
        Unknown = 0,
        Asleep = 1,
        Awake = 2,
        Dead = 3,
        Alive = 4
    }

    public enum RemoveNodeReason
    {
        Excluded = 0,
        ProxyExcluded = 1,
        RemoveFailed = 2,
        Replaced = 3,
        ProxyReplaced = 4,
        Reset = 5,
        SmartStartFailed = 6
    }

    public enum ConfigValueFormat
    {
        SignedInteger = 0,
        UnsignedInteger = 1,
        Enumerated = 2,
        BitField = 3
    }

    public enum NodeFirmwareUpdateStatus
    {
        ErrorTimeout = -1,
        ErrorChecksum = 0,
        ErrorTransmissionFailed = 1,
        ErrorInvalidManufacturerId = 2,
        ErrorInvalidFirmwareId = 3,
        ErrorInvalidFirmwareTarget = 4,
        ErrorInvalidHeaderInformation = 5,
        ErrorInvalidHeaderFormat = 6,
        ErrorInsufficientMemory = 7,
        ErrorInvalidHardwareVersion = 8,
        ErrorNotNeeded = 9,
        ErrorInvalidFirmwareFile = 10,
        // The server's OK_WaitingForActivation, OK_NoRestart and OK_RestartPending.
        ErrorFirmwareFileActivationFailed = 0xFD,
        OkNoRestart = 0xFE,
        ErrorWillReboot = 0xFF
    }
}
