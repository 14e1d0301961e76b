// Stand-in for the legacy plugin API's data types: what the host, its plugins and scripts pass to each other.
using System;
using System.Runtime.Serialization;

namespace HomeSeerAPI
{
    public partial interface IPlugInAPI
    {
        /// <summary>Identifies one plugin trigger or action inside an event, with the plugin's own data.</summary>
        [Serializable]
        public struct strTrigActInfo
        {
            public int evRef;
            public int UID;
            public int TANumber;
            public int SubTANumber;
            public byte[] DataIn;
            public string Instance;
        }

        /// <summary>What a plugin's trigger/action page post gives back.</summary>
        [Serializable]
        public struct strMultiReturn
        {
            public string sResult;
            public byte[] DataOut;
            public strTrigActInfo TrigActInfo;
        }

        public enum enumInterfaceStatus
        {
            OK = 0,
            INFO = 1,
            WARNING = 2,
            CRITICAL = 3,
            FATAL = 4
        }

        [Serializable]
        public struct strInterfaceStatus
        {
            public enumInterfaceStatus intStatus;
            public string sStatus;
        }

        public enum enumPollResult
        {
            Unknown = 0,
            Success = 1,
            Error = 2,
            ErrorComm = 3,
            NotFound = 4,
            DTO = 5,
            Other = 6
        }

        [Serializable]
        public struct PollResultInfo
        {
            public enumPollResult Result;
            public double Value;
        }
    }

    /// <summary>A link or page that a plugin registers with the host's web server or menus.</summary>
    [Serializable]
    public class WebPageDesc
    {
        public enum eJUIPageType
        {
            NotJUI = 0,
            Settings = 1,
            Feature = 2,
            DeviceInc = 3
        }

        /// <summary>JUIPageType's kinds as the web server's link registration names them.</summary>
        public enum WebPageType
        {
            ConfigLink = eJUIPageType.Settings,
            PluginDeviceIncludeConditionDOM = eJUIPageType.DeviceInc,
            UserPage = 4
        }

        public string plugInName = "";
        public string plugInInstance = "";
        public string PluginID = "";
        public string link = "";
        public string linktext = "";
        public string page_title = "";
        public int order;
        public bool IsJUI;
        public eJUIPageType JUIPageType;
    }

    /// <summary>A name with a value.</summary>
    [Serializable]
    public struct Pair
    {
        public string Name;
        public string Value;
    }

    /// <summary>A log record as the legacy API hands it out.</summary>
    [Serializable]
    public class LogEntry
    {
        public DateTime LogTime;
        public string LogType = "";
        public string LogText = "";
        public string LogStyleColor = "";
        public int LogPriority;
        public string LogFrom = "";
        public int LogErrorCode;
        public int LogLength;
        public int LogID;
    }

    /// <summary>The last phrase a speaker client recognised.</summary>
    [Serializable]
    public class clsLastVR
    {
        public string Raw = "";
        public string Parsed = "";
        public string Host = "";
        public string Instance = "";
        public int ID;
        public DateTime Time;
    }

    /// <summary>One event as the legacy API describes it.</summary>
    [Serializable]
    public struct strEventData
    {
        public int Event_Ref;
        public string Event_Name;
        public string Event_Type;
        public string Event_Group;
        public int GroupID;
        public string UserNote;
        public DateTime Last_Time_Triggered;
        public bool Flag_Enabled;
        public bool Flag_Do_Not_Log;
        /// <summary>The group's name (Event_Group) and the last trigger time, as the touch server reads them.</summary>
        public string GroupName { get => Event_Group; set => Event_Group = value; }
        public DateTime Last_Triggered { get => Last_Time_Triggered; set => Last_Time_Triggered = value; }
    }

    /// <summary>One event group as the legacy API describes it.</summary>
    [Serializable]
    public struct strEventGroupData
    {
        public int GroupID;
        public string GroupName;
    }

    /// <summary>One search hit that a plugin returns.</summary>
    [Serializable]
    public class SearchReturn
    {
        public string RType = "";
        public string RDescription = "";
        public string RValue = "";
    }

    /// <summary>A connected speaker client (host name and instance) as the speech service keeps it.</summary>
    public class RemoteHost
    {
        public string hostname = "";
        public string instance = "";
        public string ipaddr = "";
        public long clientID;
        public bool valid;
        public IFromSpeaker client;
        /// <summary>The host's voice-recognition object for this client.</summary>
        public object vr;
        public int SpeakingCount;
        public DateTime LastBusyCheck;
        /// <summary>Guards SpeakingCount.</summary>
        public readonly object Lock = new object();
    }

    public enum eOSType
    {
        windows = 0,
        linux = 1
    }

    public enum CD_DAY_IS_TYPE
    {
        FIRST = 1,
        SECOND = 2,
        THIRD = 3,
        FOURTH = 4,
        FIFTH = 5,
        LAST = 6
    }

    public enum CD_DAY_EvenOdd
    {
        Even = 0,
        Odd = 1
    }

    public enum speak_error_values
    {
        seTTSOK = 0,
        SP_OK = 0,
        seMuted = 1,
        SP_OTHER = 2
    }

    public enum speak_type_values
    {
        // Values as the speech service acts on them: text is spoken (WAVE_TYPE), a wave file is
        // played (WAVE_AUDIO), a message is sent (SPEAK_TYPE, passed as 2).
        stTTS = 0,
        WAVE_TYPE = 0,
        stLastWav = 1,
        WAVE_AUDIO = 1,
        SPEAK_TYPE = 2
    }

    public enum media_operation_values
    {
        Load = 1,
        Pause = 2,
        Unpause = 3,
        Mute = 4,
        Unmute = 5,
        SetVolume = 6,
        GetVolume = 7,
        GetState = 8,
        GetTrack = 9,
        IsBusy = 10,
        Stop = 11
    }

    /// <summary>Commands of the relay tunnel between the host and the remote-access service.</summary>
    public enum TunnelCommand
    {
        REGISTER = 1,
        REGISTER_OK = 2,
        SERVER_KEEPALIVE = 3,
        CS_KEEP_ALIVE = 4,
        CS_CONNECT_HS = 5,
        CS_HS_DATA = 6,
        CS_END_HS_CONNECTION = 7,
        CS_CONNECT_HSTOUCH = 8,
        CS_HSTOUCH_DATA = 9,
        CS_END_HSTOUCH_CONNECTION = 10,
        ClientDisconnected = 11,
        EXTERNAL_LOGIN = 12,
        ProxyTraffic = 13,
        SV_DEVICE_LIST = 14,
        SV_ERROR = 15,
        SV_JSON_REQUEST = 16,
        SV_JSON_RESPONSE = 17,
        SV_FILE_UPLOAD = 18,
        SV_FILE_UPLOAD_RESPONSE = 19
    }

    /// <summary>One frame of the relay tunnel (sent with BinaryFormatter).</summary>
    [Serializable]
    public class TunnelMessage
    {
        public int version = 1;
        public TunnelCommand Command;
        public int ID;
        public byte[] Data;
    }

    public static class DeviceTypeInfo_m
    {
        /// <summary>What kind of device this is: its API, type number and sub-type.</summary>
        [Serializable, DataContract]
        public class DeviceTypeInfo
        {
            public enum eDeviceAPI
            {
                No_API = 0,
                Plug_In = 4,
                Thermostat = 16,
                Media = 32,
                Security = 8,
                SourceSwitch = 64,
                Script = 128,
                Energy = 256,
                Z_Wave = 512
            }

            public enum eDeviceType_Energy
            {
                Watts = 1,
                KWH = 2,
                Amps = 3,
                Volts = 4
            }

            [DataMember] public eDeviceAPI Device_API { get; set; }
            [DataMember] public int Device_Type { get; set; }
            [DataMember] public int Device_SubType { get; set; }
            [DataMember] public string Device_SubType_Description { get; set; } = "";
            [DataMember] public string Device_Type_Description { get; set; } = "";
            /// <summary>The API the device belongs to, by name.</summary>
            public string Device_API_Description => Device_API.ToString();
        }
    }
}
